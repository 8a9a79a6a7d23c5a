/*
 * Exposes an empty vertical-CS dependency table: getList returns null, not an empty array, so
 * callers must check for null.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /////////////////////////////////////////////////////////////////////////////
    // PeDBbuiltinVertcsDep		dependency of verticalcs on datum
    class PeDBbuiltinVertcsDep
    {
        private static int [][] list = null;
        internal static int [][] getList()
        {
            return list;
        }
    }
}
