    //    This file contains C# arrays of built-in metadata
    //
    using ESRI.ArcGIS.PE.DB.Objedit;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// Built-in response to applications requesting metadata.
    /// </summary>
    class PeDBbuiltinGeoxyzcsMda
    {
        /// <summary>
        /// No built-in metadata exists for this type; callers get an empty array, never null.
        /// </summary>
        static PeDBbuiltinMDAentry[] list = new PeDBbuiltinMDAentry[0];

        internal static PeDBbuiltinMDAentry[] getList()
        {
            return list;
        }
    }
}
