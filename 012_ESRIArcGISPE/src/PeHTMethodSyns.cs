/*
 * Supplies the HTMethod synonym list that PeSynonym.lookup consults.
 */
namespace ESRI.ArcGIS.PE{
	public class PeHTMethodSyns{
        static private PeSynonymEntry[] list;

		static public PeSynonymEntry[] getList() {
			return list;
		}

	}
}
