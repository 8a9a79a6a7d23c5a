/*
 * Keeps a static table of seven integer code pairs, and getList returns the shared array itself,
 * so any write through it changes the table for every later caller.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
  {
  internal class PeDBbuiltinVertcsChg
    {
    /****************************************/
    static private int[][] list=
      {
      new int[] {105701, 5799},
      new int[] {105702, 5613},
      new int[] {105790, 3855},
      new int[] {105791, 3886},
      new int[] {105792, 4440},
      new int[] {105793, 3900},
      new int[] {105794, 4458}
      };

    /****************************************/
    static internal int[][] getList()
      {
      return (list);
      }
    }
}
