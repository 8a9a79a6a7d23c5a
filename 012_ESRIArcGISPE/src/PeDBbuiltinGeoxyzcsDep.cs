/*
 * Static table of three-integer rows, which getList returns as the shared array.
 */
namespace ESRI.ArcGIS.PE
{
	namespace DB
	{
		namespace Builtin
		{
			internal class PeDBbuiltinGeoxyzcsDep
			{
				static int[][]    list = new int[][]{
					new int[]{ 108001, 1001, 9001, },
				};
				internal static int[][] getList(){ return list; }
			}
		}
	}
}
