/*
 * Exposes a private table of integer arrays that starts null; getList returns that field
 * unchanged.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{    
	internal class PeDBbuiltinAreaunitChg
	{
		private static int[][] list = null;
		internal static int[][] getList() {return list;}
	}
}
