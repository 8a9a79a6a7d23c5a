using System;
using System.Text;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// The geographic-to-UTM half of the UTM notation, and the zone arithmetic and transverse
	/// Mercator calls that the MGRS and USNG notations share with it.
	/// </summary>
	public partial class PeNotationUtm
	{
		internal const string UTM_BANDS = "CDEFGHJKLMNPQRSTUVWX";

		/// <summary>
		/// Zone 1-60 for a longitude in degrees; 180 falls in zone 60 unless zone1At180 is set.
		/// With exceptions, the Norway (32V) and Svalbard (31X-37X) zones apply.
		/// </summary>
		internal static int zone(double lat, double lon, bool zone1At180, bool exceptions)
		{
			int z = (int)Math.Floor((lon + 180.0) / 6.0) + 1;
			if (z > 60)
				z = zone1At180 ? 1 : 60;
			if (z < 1)
				z = 1;
			if (exceptions)
			{
				if (lat >= 56.0 && lat < 64.0 && lon >= 3.0 && lon < 12.0)
					z = 32;
				if (lat >= 72.0 && lat < 84.0 && lon >= 0.0 && lon < 42.0)
					z = (lon < 9.0) ? 31 : (lon < 21.0) ? 33 : (lon < 33.0) ? 35 : 37;
			}
			return z;
		}

		/// <summary>Latitude band letter C-X for -80 ≤ lat &lt; 84, else '\0'.</summary>
		internal static char band(double lat)
		{
			if (lat < -80.0 || lat >= 84.0)
				return '\0';
			int i = (int)Math.Floor((lat + 80.0) / 8.0);
			return UTM_BANDS[Math.Min(i, UTM_BANDS.Length - 1)];
		}

		internal static double[] spheroid(PeGeogcs geogcs)
		{
			PeSpheroid sp = geogcs.getDatum().getSpheroid();
			double f = sp.getFlattening();
			return new double[] { sp.getAxis(), f * (2.0 - f) };
		}

		private static double[] zoneParm(int zone, bool south)
		{
			double[] parm = new double[16];
			parm[0] = 500000.0;
			parm[1] = south ? 1.0e7 : 0.0;
			parm[2] = PeMacros.PE_DEG_TO_RAD((zone - 31) * 6.0 + 3.0);
			parm[5] = 0.9996;
			return parm;
		}

		/// <summary>Longitude and latitude in radians to zone easting and northing.</summary>
		internal static bool utmForward(double[] sph, int zone, bool south, double lon, double lat, out double x, out double y)
		{
			x = y = double.NaN;
			PeProjection tm = PeProjList.getProjection(PeProjectionDefs.PE_PRJ_TRANSVERSE_MERCATOR);
			if (tm == null)
				return false;
			double[] parm = zoneParm(zone, south);
			PeConstants c = (tm.getPCSConstFunc() != null) ? tm.getPCSConstFunc()(sph, parm) : null;
			double[,] cd = { { lon, lat } };
			if (tm.getForward()(sph, parm, 1, cd, c != null ? c.getIvals() : null, c != null ? c.getDvals() : null) != 1)
				return false;
			x = cd[0, 0] + parm[0];
			y = cd[0, 1] + parm[1];
			return !double.IsNaN(x) && !double.IsNaN(y);
		}

		/// <summary>Zone easting and northing to longitude and latitude in radians.</summary>
		internal static bool utmInverse(double[] sph, int zone, bool south, double x, double y, out double lon, out double lat)
		{
			lon = lat = double.NaN;
			PeProjection tm = PeProjList.getProjection(PeProjectionDefs.PE_PRJ_TRANSVERSE_MERCATOR);
			if (tm == null)
				return false;
			double[] parm = zoneParm(zone, south);
			PeConstants c = (tm.getPCSConstFunc() != null) ? tm.getPCSConstFunc()(sph, parm) : null;
			double[,] cd = { { x - parm[0], y - parm[1] } };
			if (tm.getInverse()(sph, parm, 1, cd, c != null ? c.getIvals() : null, c != null ? c.getDvals() : null) != 1)
				return false;
			lon = cd[0, 0];
			lat = cd[0, 1];
			return !double.IsNaN(lon) && !double.IsNaN(lat);
		}

		/// <summary>
		/// Writes zone, band (or N/S with PE_UTM_OPTS_NS), a 6-digit easting and a 7-digit
		/// northing, rounded to the metre: "31N 500000 0000000" with PE_UTM_OPTS_ADD_SPACES.
		/// Points outside -80..84 degrees get a null string and are not counted.
		/// </summary>
		public static int
		geog_to_utm(PeGeogcs geogcs, int n, double[,] coord, int mode, string[] str)
		{
			if (geogcs == null || coord == null || str == null || str.Length < n)
				return 0;
			double[] sph = spheroid(geogcs);
			double unit = geogcs.getUnit().getUnitFactor();
			string sep = ((mode & PE_UTM_OPTS_ADD_SPACES) != 0) ? " " : "";
			int done = 0;
			for (int i = 0; i < n; i++)
			{
				str[i] = null;
				double lon = PeMath.delta(coord[i, 0] * unit), lat = coord[i, 1] * unit;
				double latd = PeMacros.PE_RAD_TO_DEG(lat), lond = PeMacros.PE_RAD_TO_DEG(lon);
				char b = band(latd);
				if (b == '\0' || double.IsNaN(lond))
					continue;
				int z = zone(latd, lond, false, false);
				bool south = latd < 0.0;
				double x, y;
				if (!utmForward(sph, z, south, lon, lat, out x, out y))
					continue;
				if ((mode & PE_UTM_OPTS_NS) != 0)
					b = south ? 'S' : 'N';
				long e = (long)Math.Round(x), nn = (long)Math.Round(y);
				if (e < 0 || e > 999999 || nn < 0 || nn > 9999999)
					continue;
				str[i] = z.ToString() + b + sep + e.ToString("D6") + sep + nn.ToString("D7");
				done++;
			}
			return done;
		}
	}
}
