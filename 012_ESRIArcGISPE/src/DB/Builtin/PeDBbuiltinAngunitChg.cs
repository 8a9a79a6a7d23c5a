/*
 * Supplies the angular-unit code-change table, which stays null, so lookups find nothing.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
  /**
   * hide 
   */
  	internal class PeDBbuiltinAngunitChg
	{
    private static int[][] list = null;
    internal static int[][] getList()
    {
      return list;
    }
	}
}
