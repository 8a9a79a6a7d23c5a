namespace ESRI.ArcGIS.PE
{
	/// <summary> This class defines all the vertical transform name synonyms.
	/// </summary>
	
	public class PeVerttranSyns
	{
		/// <summary>
		/// Never assigned here, so getList returns null unless set elsewhere.
		/// </summary>
		private static PeSynonymEntry[] list;
		/// <summary> Return a Vector of PeSynonymEntries.
		/// </summary>
		
		public static PeSynonymEntry[] getList()
		{
			return PeVerttranSyns.list;
		}
	}
}
