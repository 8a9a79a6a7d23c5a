namespace ESRI.ArcGIS.PE
{
	//
	// PeSpheroidSyns
	//
	/// <summary> This class defines all the spheroid name synonyms.
	/// </summary>
	
	public class PeSpheroidSyns
	{
		/// <summary> Return a Vector of PeSynonymEntries.
		/// </summary>
		
		public static PeSynonymEntry[] getList()
		{
			return PeSpheroidSyns.list;
		}
		
		private static PeSynonymEntry[] list;
		static PeSpheroidSyns()
		{
			// An empty array, so callers get zero entries rather than null.
			list = new PeSynonymEntry[0];
		}
	}
}
