/*
 * Holds a fixed table of integer code pairs and returns the same array object from getList.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
  {

  internal class PeDBbuiltinSpheroidChg
    {
    /***************************************/
    static private int[][] list=
      {
      new int[] {107005, 7053},
      new int[] {107006, 7056},
      new int[] {107036, 7050}
      };

    /***************************************/
    static internal int[][] getList()
      {
      return (list);
      }
    }
}
