using System;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A workspace as the schema of a mobile cache describes it.
    /// </summary>
    public class Workspace : MobileServices.Workspace
    {
        internal Workspace(MobileCacheSchema schema, int index)
            : base(NativeMethods.MobileCacheSchema_GetWorkspace(schema.NativeHandle, index), index)
        {
        }

        internal Workspace(Workspace workspace)
            : base(workspace)
        {
        }
    }
}
