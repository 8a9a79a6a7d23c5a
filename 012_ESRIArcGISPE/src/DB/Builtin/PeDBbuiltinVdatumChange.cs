/*
 * Two internal classes each hold a static table of integer arrays, exposed through getList; the
 * first is a fixed list of pairs.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	/// <summary>
	/// Summary description for PeDBbuiltinVdatumChange.
	/// </summary>
	internal class PeDBbuiltinVDatumChg
	{
		static int[][] list = 
		{
			new int[]{105101, 5206},
			new int[]{105102, 5208},
			new int[]{105290, 1027},
			new int[]{105291, 1028},
			new int[]{105292, 1039},
			new int[]{105293, 1030},
			new int[]{105294, 1040},
		};

		internal  static int[][] getList()
		{
			// Returns the shared array itself, so caller edits affect every later caller.
			return list;
		}
	}

	internal class PeDBbuiltinPrimemDep
	{
		static int[][] list;

		static PeDBbuiltinPrimemDep()
		{
		}

		internal  static int[][] getList()
		{
			return list;
		}
	}


}
