/*
 * Keeps a static array of built-in definition entries and hands it out through getList.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    partial class PeDBbuiltinProjcsDef
    {

        private static PeDBbuiltinDefEntry[] list = null;
        internal static PeDBbuiltinDefEntry[] getList()
        {
            // Returns the shared array itself, not a copy, and null while unset.
            return list;
        }
    }
}
