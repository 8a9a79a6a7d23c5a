/*
 * Converts geographic coordinates to MGRS strings and back. The public batch methods turn each
 * point into radians with the geogcs unit factor and choose old or new row lettering once per
 * batch with oldStyle. They then call format or parse per point, and a failed point gets a null
 * string or a NaN pair and is not counted. Between 80S and 84N both directions go through the
 * PeNotationUtm transverse Mercator helpers and lay 100 km square letters over them. Toward the
 * poles they use the stereographic in ups with the UPS letter tables.
 */
using System;
using System.Text;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// MGRS notation: UTM zone and band, the 100 km square letters and the easting and northing
	/// digits within the square; UPS (bands A, B, Y, Z) near the poles.
	/// </summary>
	public class PeNotationMgrs
	{
		/// <summary>Letter scheme chosen from the spheroid (old style for the older spheroids).</summary>
		public const int PE_MGRS_STYLE_AUTO = 0x0000;
		/// <summary>New style (AA) 100 km row letters.</summary>
		public const int PE_MGRS_STYLE_NEW = 0x0100;
		/// <summary>Old style (AL) 100 km row letters, used with Bessel and Clarke spheroids.</summary>
		public const int PE_MGRS_STYLE_OLD = 0x0200;
		/// <summary>Longitude 180 goes to zone 1 instead of zone 60.</summary>
		public const int PE_MGRS_180_ZONE_1_PLUS = 0x1000;
		/// <summary>Separate zone/band, square letters, easting and northing with spaces.</summary>
		public const int PE_MGRS_ADD_SPACES = 0x8000;

		const string COLS = "ABCDEFGHJKLMNPQRSTUVWXYZ";
		/// <summary>
		/// Row letters repeat every 20 squares, so one letter stands for northings 2,000 km apart;
		/// parse picks the right cycle from the band.
		/// </summary>
		const string ROWS = "ABCDEFGHJKLMNPQRSTUV";
		const double UPS_K0 = 0.994;
		const double UPS_FALSE = 2000000.0;

		/// <summary>
		/// An explicit STYLE_OLD bit wins over STYLE_NEW; with neither bit set the spheroid name
		/// decides, so geogcs must not be null here.
		/// </summary>
		static bool oldStyle(PeGeogcs geogcs, int mode)
		{
			if ((mode & PE_MGRS_STYLE_OLD) != 0) return true;
			if ((mode & PE_MGRS_STYLE_NEW) != 0) return false;
			string name = geogcs.getDatum().getSpheroid().getName();
			return name != null && (name.StartsWith("Bessel", StringComparison.OrdinalIgnoreCase) ||
				name.StartsWith("Clarke_1866", StringComparison.OrdinalIgnoreCase) ||
				name.StartsWith("Clarke_1880", StringComparison.OrdinalIgnoreCase));
		}

		static string colSet(int zone)
		{
			// Column letters cycle every three zones: zone 1 uses A-H, zone 2 J-R, zone 3 S-Z, and
			// zone 4 starts again at A-H.
			int set = zone % 3;
			return set == 1 ? "ABCDEFGH" : set == 2 ? "JKLMNPQR" : "STUVWXYZ";
		}

		static int rowOffset(int zone, bool old)
		{
			// Even zones shift the row letters by 5 and old style shifts them by a further 10;
			// callers apply the shift modulo 20.
			return ((zone % 2 == 0) ? 5 : 0) + (old ? 10 : 0);
		}

		/// <summary>Polar stereographic of UPS; forward when inverse is false.</summary>
		static bool ups(double[] sph, bool north, bool inverse, ref double a, ref double b)
		{
			PeProjection ps = PeProjList.getProjection(PeProjectionDefs.PE_PRJ_STEREOGRAPHIC);
			if (ps == null) return false;
			double[] parm = new double[16];
			parm[5] = UPS_K0;
			parm[6] = north ? PeDefs.PE_PI2 : -PeDefs.PE_PI2;
			// The 2,000,000 m false origin is stripped before the inverse and added after the
			// forward, so a and b go in as metres and come out as radians, or the reverse.
			double[,] cd = { { inverse ? a - UPS_FALSE : a, inverse ? b - UPS_FALSE : b } };
			int rc = inverse ? ps.getInverse()(sph, parm, 1, cd, null, null) : ps.getForward()(sph, parm, 1, cd, null, null);
			if (rc != 1) return false;
			a = inverse ? cd[0, 0] : cd[0, 0] + UPS_FALSE;
			b = inverse ? cd[0, 1] : cd[0, 1] + UPS_FALSE;
			return !double.IsNaN(a) && !double.IsNaN(b);
		}

		static string upsCols(char zl)
		{
			// The west halves (A, Y) and east halves (B, Z) have their own column letters;
			// subtracting upsColStart from the 100 km index picks the letter.
			switch (zl)
			{
				case 'A': return "JKLPQRSTUXYZ";
				case 'B': return "ABCFGHJKLPQR";
				case 'Y': return "JKLPQRSTUXYZ";
				default: return "ABCFGHJKLPQR";
			}
		}

		static int upsColStart(char zl) { return (zl == 'A' || zl == 'Y') ? 8 : 20; }
		static string upsRows(char zl) { return (zl == 'A' || zl == 'B') ? "ABCDEFGHJKLMNPQRSTUVWXYZ" : "ABCDEFGHJKLMNP"; }
		static int upsRowStart(char zl) { return (zl == 'A' || zl == 'B') ? 8 : 13; }

		static long digits(double v, int nd, bool rounding)
		{
			double s = v / Math.Pow(10.0, 5 - nd);
			// 23487.6 m with nd 3 scales to 234.876, which truncates to 234 or rounds to 235; the
			// 1e-9 nudge stops a product such as 234.9999999999 from truncating one low.
			return rounding ? (long)Math.Round(s) : (long)Math.Floor(s + 1e-9);
		}

		internal static string format(PeGeogcs geogcs, double lon, double lat, int num_digits, bool rounding, int mode, bool old)
		{
			double[] sph = PeNotationUtm.spheroid(geogcs);
			if (num_digits < 0) num_digits = 0;
			if (num_digits > 8) num_digits = 8;
			double latd = PeMacros.PE_RAD_TO_DEG(lat), lond = PeMacros.PE_RAD_TO_DEG(lon);
			string sep = ((mode & PE_MGRS_ADD_SPACES) != 0) ? " " : "";
			string head;
			double x, y;
			string sq;
			if (latd >= -80.0 && latd < 84.0)
			{
				int z = PeNotationUtm.zone(latd, lond, (mode & PE_MGRS_180_ZONE_1_PLUS) != 0, true);
				if (!PeNotationUtm.utmForward(sph, z, latd < 0.0, lon, lat, out x, out y))
					return null;
				int col = (int)Math.Floor(x / 100000.0);
				int row = (int)Math.Floor(y / 100000.0);
				// Only eastings from 100,000 to 899,999 m have a column letter; any other easting
				// yields no string.
				if (col < 1 || col > 8)
					return null;
				// In zone 18, new style, x = 323487 and y = 4306483 give col 3, which is U in set
				// S-Z, and row 43, which gives (43 + 5) % 20 = 8, the letter J.
				sq = "" + colSet(z)[col - 1] + ROWS[(row + rowOffset(z, old)) % 20];
				head = z.ToString("D2") + PeNotationUtm.band(latd);
			}
			else
			{
				// The south gives A or B and the north Y or Z, with eastern longitudes taking B or
				// Z.
				char zl = (latd < 0.0) ? (lond < 0.0 ? 'A' : 'B') : (lond < 0.0 ? 'Y' : 'Z');
				x = lon; y = lat;
				if (!ups(sph, latd > 0.0, false, ref x, ref y))
					return null;
				int ci = (int)Math.Floor(x / 100000.0) - upsColStart(zl);
				int ri = (int)Math.Floor(y / 100000.0) - upsRowStart(zl);
				if (ci < 0 || ci >= upsCols(zl).Length || ri < 0 || ri >= upsRows(zl).Length)
					return null;
				sq = "" + upsCols(zl)[ci] + upsRows(zl)[ri];
				head = zl.ToString();
			}
			double ex = x % 100000.0, ny = y % 100000.0;
			long e = digits(ex, num_digits, rounding), nn = digits(ny, num_digits, rounding);
			long lim = (long)Math.Pow(10.0, num_digits);
			// Rounding can reach the next square, as 99999.7 m at 5 digits rounds to 100000; the
			// value is then held at 99999.
			if (e >= lim) e = lim - 1;
			if (nn >= lim) nn = lim - 1;
			string body = (num_digits == 0) ? "" : sep + e.ToString("D" + num_digits) + sep + nn.ToString("D" + num_digits);
			return head + sep + sq + body;
		}

		public static int geog_to_mgrs_extended(PeGeogcs geogcs, int n, double[,] coord, int num_digits, bool rounding, int mode, string[] str)
		{
			if (geogcs == null || coord == null || str == null)
				return 0;
			double unit = geogcs.getUnit().getUnitFactor();
			bool old = oldStyle(geogcs, mode);
			int done = 0;
			for (int i = 0; i < n; i++)
			{
				str[i] = format(geogcs, PeMath.delta(coord[i, 0] * unit), coord[i, 1] * unit, num_digits, rounding, mode, old);
				if (str[i] != null) done++;
			}
			return done;
		}

		/// <summary>
		/// Reads one MGRS string into radians; the point is the south-west corner of the cell the
		/// digits describe.
		/// </summary>
		internal static bool parse(PeGeogcs geogcs, string s, bool old, out double lon, out double lat)
		{
			lon = lat = double.NaN;
			if (s == null) return false;
			s = s.Replace(" ", "").ToUpper();
			double[] sph = PeNotationUtm.spheroid(geogcs);
			int k = 0, z = 0;
			while (k < s.Length && k < 2 && char.IsDigit(s[k])) z = z * 10 + (s[k++] - '0');
			if (s.Length < k + 3) return false;
			char b = s[k], c1 = s[k + 1], c2 = s[k + 2];
			string dg = s.Substring(k + 3);
			// The digit tail splits evenly into easting and northing, at most 8 digits each:
			// 234064 gives nd 3, an easting of 23400 m and a northing of 6400 m.
			if (dg.Length % 2 != 0 || dg.Length > 16) return false;
			foreach (char ch in dg) if (!char.IsDigit(ch)) return false;
			int nd = dg.Length / 2;
			double scale = Math.Pow(10.0, 5 - nd);
			double e = (nd == 0) ? 0.0 : long.Parse(dg.Substring(0, nd)) * scale;
			double nn = (nd == 0) ? 0.0 : long.Parse(dg.Substring(nd)) * scale;
			if (k == 0)
			{
				if ("ABYZ".IndexOf(b) < 0) return false;
				int ci = upsCols(b).IndexOf(c1), ri = upsRows(b).IndexOf(c2);
				if (ci < 0 || ri < 0) return false;
				double x = (ci + upsColStart(b)) * 100000.0 + e;
				double y = (ri + upsRowStart(b)) * 100000.0 + nn;
				if (!ups(sph, b == 'Y' || b == 'Z', true, ref x, ref y)) return false;
				lon = x; lat = y;
				return true;
			}
			if (z < 1 || z > 60 || PeNotationUtm.UTM_BANDS.IndexOf(b) < 0) return false;
			int col = colSet(z).IndexOf(c1), row = ROWS.IndexOf(c2);
			if (col < 0 || row < 0) return false;
			bool south = b < 'N';
			double easting = (col + 1) * 100000.0 + e;
			// Adding 40 keeps the dividend positive, since row minus offset can reach -15; row J
			// (8) in zone 18, new style, gives (8 - 5 + 40) % 20 = 3, a 300,000 m base.
			double northing = ((row - rowOffset(z, old) + 40) % 20) * 100000.0 + nn;
			// The band's southern edge on the central meridian fixes the 2000 km cycle.
			double bandLat = -80.0 + 8.0 * PeNotationUtm.UTM_BANDS.IndexOf(b);
			double cx, minN;
			if (!PeNotationUtm.utmForward(sph, z, south, PeMacros.PE_DEG_TO_RAD((z - 31) * 6.0 + 3.0), PeMacros.PE_DEG_TO_RAD(bandLat), out cx, out minN))
				return false;
			// For band S (32N) the band edge projects to about 3,540,000 m, floored to 3,500,000,
			// so 306483 is raised in 2,000,000 m steps to 4306483.
			minN = Math.Floor(minN / 100000.0) * 100000.0;
			while (northing < minN) northing += 2000000.0;
			return PeNotationUtm.utmInverse(sph, z, south, easting, northing, out lon, out lat);
		}

		public static int mgrs_to_geog_extended(PeGeogcs geogcs, int n, string[] str, int mode, double[,] coord)
		{
			if (geogcs == null || coord == null || str == null)
				return 0;
			double unit = geogcs.getUnit().getUnitFactor();
			bool old = oldStyle(geogcs, mode);
			int done = 0;
			for (int i = 0; i < n; i++)
			{
				double lon, lat;
				// NaN is stored first so that a failed parse leaves NaN; radians are divided back
				// into geogcs units.
				coord[i, 0] = coord[i, 1] = double.NaN;
				if (!parse(geogcs, str[i], old, out lon, out lat))
					continue;
				coord[i, 0] = lon / unit;
				coord[i, 1] = lat / unit;
				done++;
			}
			return done;
		}
	}
}
