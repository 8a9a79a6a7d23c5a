using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// The geographic-to-GEOREF half of the GEOREF notation; georef_to_geog reads what this writes.
	/// </summary>
	public partial class PeNotationGeoref
	{
		/// <summary>
		/// Writes the 15-degree letters (longitude, latitude), the 1-degree letters (longitude,
		/// latitude) and num_digits (2-9) digits of minutes for longitude and then for latitude.
		/// Minutes are rounded when numeric_rounding is set and truncated otherwise.
		/// </summary>
		public static int
		geog_to_georef(PeGeogcs geogcs, int n, double[,] coord, int num_digits, bool numeric_rounding, string[] str)
		{
			const string zones = "ABCDEFGHJKLMNPQRSTUVWXYZ";
			const string degrees = "ABCDEFGHJKLMNPQ";
			if (coord == null || str == null)
				return 0;
			if (num_digits < 2) num_digits = 2;
			if (num_digits > 9) num_digits = 9;
			double unit = (geogcs != null) ? geogcs.getUnit().getUnitFactor() : PeDefs.PE_PI180;
			double scale = Math.Pow(10.0, num_digits - 2);
			long full = 60L * (long)scale;
			int done = 0;
			for (int k = 0; k < n; k++)
			{
				str[k] = null;
				double lon = PeMacros.PE_RAD_TO_DEG(PeMath.delta(coord[k, 0] * unit)) + 180.0;
				double lat = PeMacros.PE_RAD_TO_DEG(coord[k, 1] * unit) + 90.0;
				if (double.IsNaN(lon) || double.IsNaN(lat) || lat < 0.0 || lat > 180.0)
					continue;
				// Work in units of the last digit so that rounding carries into degrees.
				long ulon = numeric_rounding ? (long)Math.Round(lon * 60.0 * scale) : (long)Math.Floor(lon * 60.0 * scale);
				long ulat = numeric_rounding ? (long)Math.Round(lat * 60.0 * scale) : (long)Math.Floor(lat * 60.0 * scale);
				if (ulon >= 360L * full) ulon -= 360L * full;
				if (ulat >= 180L * full) ulat = 180L * full - 1;
				long dlon = ulon / full, dlat = ulat / full;
				long mlon = ulon % full, mlat = ulat % full;
				str[k] = "" + zones[(int)(dlon / 15)] + zones[(int)(dlat / 15)] + degrees[(int)(dlon % 15)] + degrees[(int)(dlat % 15)]
					+ mlon.ToString("D" + num_digits) + mlat.ToString("D" + num_digits);
				done++;
			}
			return done;
		}
	}
}
