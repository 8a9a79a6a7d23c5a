namespace ESRI.ArcGIS.PE
{
	public class PeGeoxyzcsSyns
	{
		/// <summary>
		/// Each table is searched by binary search in synonym order, so new rows must keep the
		/// table sorted by synonym name, then authority.
		/// </summary>
		static PeSynonymEntry[] list = 
		{
			// Synonym					Actual name
			//                     
			new PeSynonymEntry
			(	"GCS_WGS_1984", "World Geocentric",  "EPSG"      ,true   ), // EPSG ar 20000 mistake
		};
		public static PeSynonymEntry[] getList()
		{
			return list;
		} //eof
	} //eoc
} //eons ESRI.ArcGIS.PE
