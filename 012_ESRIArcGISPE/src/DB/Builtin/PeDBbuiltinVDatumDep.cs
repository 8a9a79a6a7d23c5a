/*
 * Keeps a static jagged array of integer arrays and returns it through getList.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    class PeDBbuiltinVDatumDep
    {
        static int[][] list;


        internal static int[][] getList()
        {

            return list;

        }
    }
}
