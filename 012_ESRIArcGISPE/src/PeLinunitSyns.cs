namespace ESRI.ArcGIS.PE
{
	/* Wellknown text identifiers are case sensitive!
	*  Feet == Foot
	*/
	/// <summary>* The synonym versions in the factory are the authority names. </summary>
	///
	public class PeLinunitSyns
	{
		/// <summary>
		/// Each entry maps an alternate spelling to the name the factory uses. Matching is case
		/// sensitive, so a variant in another case needs its own entry.
		/// </summary>
		private static PeSynonymEntry[] list = new PeSynonymEntry[]{new PeSynonymEntry("Feet", "Foot", null, false), new PeSynonymEntry("Feet_Intl", "Foot", null, false), new PeSynonymEntry("Feet_US", "Foot_US", null, false), new PeSynonymEntry("Foot_Intl", "Foot", null, false), new PeSynonymEntry("Kilometre", "Kilometer", null, false), new PeSynonymEntry("Meters", "Meter", null, false), new PeSynonymEntry("Metre", "Meter", null, false), new PeSynonymEntry("Metres", "Meter", null, false)};
		public static PeSynonymEntry[] getList()
		{
			// Returns the shared array itself, so a change made by a caller affects every later
			// lookup.
			return list;
		}
	}
}
