/*
 * Gives internal callers the one shared static array of area code entries.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	internal partial class PeDBbuiltinAreacodeDat
	{
		private static PeDBbuiltinAreacode[] list;

		internal static PeDBbuiltinAreacode[] getList()
		{
			// Hands back the array itself, so edits show for every caller.
			return PeDBbuiltinAreacodeDat.list;
		}
	}
}
