/*
 * Hands callers the shared static jagged integer array held in list, returning the same reference
 * on every call.
 */
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	internal class PeDBbuiltinAreaunitDep
	{
		private static int[][] list;

		internal static int[][] getList()
		{
			return PeDBbuiltinAreaunitDep.list;
		}
	}
}
