namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// US National Grid: MGRS with the new-style letters, written "18S UJ 23487 06483" when
	/// add_spaces is set.
	/// </summary>
	public class PeNotationUsng
	{
		public static int geog_to_usng(PeGeogcs geogcs, int n, double[,] coord, int num_digits, bool rounding, bool add_spaces, string[] str)
		{
			int mode = PeNotationMgrs.PE_MGRS_STYLE_NEW | (add_spaces ? PeNotationMgrs.PE_MGRS_ADD_SPACES : 0);
			return PeNotationMgrs.geog_to_mgrs_extended(geogcs, n, coord, num_digits, rounding, mode, str);
		}

		public static int usng_to_geog(PeGeogcs geogcs, int n, string[] str, double[,] coord)
		{
			return PeNotationMgrs.mgrs_to_geog_extended(geogcs, n, str, PeNotationMgrs.PE_MGRS_STYLE_NEW, coord);
		}
	}
}
