namespace ESRI.ArcGIS.PE.DB.Builtin
{
  internal class PeDBbuiltinVerttranDep
  {
    // EPSG Code used in EPSG Schema
    internal static int[][] getList()
    {
      return list;
    }

    // Information for the EPSG Schema
    private static int[][] list = {
      new int[] {5418, 32},
      new int[] {5433, 64}
    };
  }
}
