namespace ESRI.ArcGIS.PE
{
	/// <summary>This class defines all the angular unit name synonyms.</summary>
	public class PeAngunitSyns
	{
		/// <summary> Return a Vector of PeSynonymEntries.</summary>
		public static PeSynonymEntry[] getList()
		{
			return list;
		}
		/// <summary>
		/// Each entry maps a plural or long unit name to its single canonical name, e.g.
		/// "Decimal_Degrees" to "Degree".
		/// </summary>
		private static PeSynonymEntry[] list =  new PeSynonymEntry[]{new PeSynonymEntry("Decimal_Degree", "Degree", null, false), new PeSynonymEntry("Decimal_Degrees", "Degree", null, false), new PeSynonymEntry("Degrees", "Degree", null, false), new PeSynonymEntry("Grads", "Grad", null, false), new PeSynonymEntry("Radians", "Radian", null, false)};
	}
}
