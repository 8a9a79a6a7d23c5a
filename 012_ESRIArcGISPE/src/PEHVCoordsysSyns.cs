/*
 * Exposes a private static array of synonym entries through getList.
 */
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE
{
	public class PeHVCoordsysSyns
	{
		private static PeSynonymEntry[] list;

		public static PeSynonymEntry[] getList() { return list; }
	}
}
