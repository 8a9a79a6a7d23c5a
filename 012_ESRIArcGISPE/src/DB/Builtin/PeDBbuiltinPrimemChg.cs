namespace ESRI.ArcGIS.PE.DB.Builtin
{
	/// <summary>	  
	/// This file contains the lists of primems with changed longitudes. 
	/// </summary>
	internal class PeDBbuiltinPrimemChg
	{
		/// <summary>
		/// Returns null, because the field below is never assigned.
		/// </summary>
		internal static int[][] getList ()
		{
			return list;
		}
		/// <summary>
		/// Never assigned, so it stays null rather than an empty array. A caller that reads Length
		/// or loops over the result without a null check will throw NullReferenceException.
		/// </summary>
		private static int[][] list;
	}
}
