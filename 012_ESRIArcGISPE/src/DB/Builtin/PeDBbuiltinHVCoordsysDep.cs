/*
 * Holds a static jagged integer array and returns that same reference from getList.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
  internal class PeDBbuiltinHVCoordsysDep
  {
    private static int[][] list;

    internal static int[][] getList()
    {
      return list;
    }
  }
}
