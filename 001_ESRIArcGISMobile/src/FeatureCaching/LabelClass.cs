using System;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// One label class (label group) of a feature source schema.
    /// </summary>
    public class LabelClass
    {
        internal LabelClass(FeatureSourceSchema schema, IntPtr labelGroupSchemaHandle)
        {
            if (schema == null)
            {
                throw new ArgumentNullException("schema");
            }
            Schema = schema;
            Name = NativeMethods.LabelGroupSchema_GetName(labelGroupSchemaHandle);
        }

        internal FeatureSourceSchema Schema { get; private set; }

        public string Name { get; private set; }
    }
}
