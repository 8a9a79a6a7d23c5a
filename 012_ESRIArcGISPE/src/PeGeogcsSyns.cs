/*
 * Keeps a fixed table of eleven synonym entries for geographic coordinate system names, two of
 * which share the same second name. getList hands the table out.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeGeogcsSyns
	{
		private static PeSynonymEntry[] list = new PeSynonymEntry[]
		{
			new PeSynonymEntry("GCS_Carthage_Degree", "GCS_Carthage", null, true),
			new PeSynonymEntry("GCS_Deutsche_Hauptdreiecksnetz", "GCS_Deutsches_Hauptdreiecksnetz", null, true),
			new PeSynonymEntry("GCS_K0_1949", "GCS_Kerguelen_Island_1949", null, true),
			new PeSynonymEntry("GCS_Kasai_1955", "GCS_Kasai_1953", null, true),
			new PeSynonymEntry("GCS_North_American_1983_CSRS98", "GCS_North_American_1983_CSRS", null, true),
			new PeSynonymEntry("GCS_Observ_Meteorologico_1939", "GCS_Observatorio_Meteorologico_1939", null, true),
			new PeSynonymEntry("GCS_Piton_des_Neiges", "GCS_Reunion_1947", null, true),
			new PeSynonymEntry("GCS_Reunion", "GCS_Reunion_1947", null, true),
			new PeSynonymEntry("GCS_Tahaa", "GCS_Tahaa_1954", null, true),
			new PeSynonymEntry("GCS_Tahiti", "GCS_Tahiti_1952", null, true),
			new PeSynonymEntry("GCS_Voirol_1875_Degree", "GCS_Voirol_1875", null, true)
		};
		/// <summary>
		/// Returns the shared array itself, so writing into it changes what every later caller
		/// sees.
		/// </summary>
		public static PeSynonymEntry[] getList()
		{
			return PeGeogcsSyns.list;
		}
	}
}
