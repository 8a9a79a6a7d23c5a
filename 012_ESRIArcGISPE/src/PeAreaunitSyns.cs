namespace ESRI.ArcGIS.PE
{
	/**
	 * Synonyms for areal unit names
	 */
	public class PeAreaunitSyns
	{
		/// <summary>
		/// Each entry maps a plural unit name to its singular form.
		/// </summary>
		private static PeSynonymEntry[] list =
		{
			new PeSynonymEntry("Acres", "Acre", null, false),
			new PeSynonymEntry("Acres_US", "Acre_US", null, false),
			new PeSynonymEntry("Hectares", "Hectare", null, false)
		};

		/**
		 * Returns the synonym list
		 * @return
		 * list with all items
		 */
		public static PeSynonymEntry[] getList()
		{
			return list;
		}
	}
}
