using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Global Area Reference System: a 30-minute cell named by a longitude band 001-720 and a
	/// latitude band AA-QZ, a 15-minute quadrant 1-4 and a 5-minute keypad digit 1-9.
	/// </summary>
	public class PeNotationGars
	{
		/// <summary>Decoded point is the lower-left corner of the cell.</summary>
		public const int PE_GARS_LL = 0x00;
		/// <summary>Decoded point is the centre of the cell.</summary>
		public const int PE_GARS_CENTER = 0x01;

		const string LETTERS = "ABCDEFGHJKLMNPQRSTUVWXYZ";

		public static int geog_to_gars(PeGeogcs geogcs, int n, double[,] coord, string[] str)
		{
			if (coord == null || str == null)
				return 0;
			double unit = (geogcs != null) ? geogcs.getUnit().getUnitFactor() : PeDefs.PE_PI180;
			int done = 0;
			for (int i = 0; i < n; i++)
			{
				str[i] = null;
				double lon = PeMacros.PE_RAD_TO_DEG(PeMath.delta(coord[i, 0] * unit));
				double lat = PeMacros.PE_RAD_TO_DEG(coord[i, 1] * unit);
				if (double.IsNaN(lon) || double.IsNaN(lat) || lat < -90.0 || lat > 90.0)
					continue;
				// Work in 5-minute steps from 180W and 90S; the east and north edges fold into the
				// last cell.
				int ix = Math.Min((int)Math.Floor((lon + 180.0) * 12.0), 4319);
				int iy = Math.Min((int)Math.Floor((lat + 90.0) * 12.0), 2159);
				int cx = ix / 6, cy = iy / 6;
				int qx = (ix % 6) / 3, qy = (iy % 6) / 3;
				int kx = ix % 3, ky = iy % 3;
				int quadrant = (qy == 1 ? 1 : 3) + qx;
				int keypad = (2 - ky) * 3 + kx + 1;
				str[i] = (cx + 1).ToString("D3") + LETTERS[cy / 24] + LETTERS[cy % 24] + quadrant + keypad;
				done++;
			}
			return done;
		}

		public static int gars_to_geog(PeGeogcs geogcs, int n, string[] str, int mode, double[,] coord)
		{
			if (coord == null || str == null)
				return 0;
			double unit = (geogcs != null) ? geogcs.getUnit().getUnitFactor() : PeDefs.PE_PI180;
			int done = 0;
			for (int i = 0; i < n; i++)
			{
				coord[i, 0] = coord[i, 1] = double.NaN;
				string s = (str[i] == null) ? "" : str[i].Replace(" ", "").ToUpper();
				if (s.Length < 5 || s.Length > 7)
					continue;
				int band;
				if (!int.TryParse(s.Substring(0, 3), out band) || band < 1 || band > 720)
					continue;
				int l1 = LETTERS.IndexOf(s[3]), l2 = LETTERS.IndexOf(s[4]);
				int cy = l1 * 24 + l2;
				if (l1 < 0 || l2 < 0 || cy >= 360)
					continue;
				double lon = -180.0 + (band - 1) * 0.5, lat = -90.0 + cy * 0.5;
				double size = 0.5;
				if (s.Length >= 6)
				{
					int q = s[5] - '0';
					if (q < 1 || q > 4)
						continue;
					size = 0.25;
					lon += ((q - 1) % 2) * size;
					lat += (q <= 2 ? 1 : 0) * size;
				}
				if (s.Length == 7)
				{
					int k = s[6] - '0';
					if (k < 1 || k > 9)
						continue;
					size = 0.25 / 3.0;
					lon += ((k - 1) % 3) * size;
					lat += (2 - (k - 1) / 3) * size;
				}
				if ((mode & PE_GARS_CENTER) != 0)
				{
					lon += size / 2.0;
					lat += size / 2.0;
				}
				coord[i, 0] = PeMacros.PE_DEG_TO_RAD(lon) / unit;
				coord[i, 1] = PeMacros.PE_DEG_TO_RAD(lat) / unit;
				done++;
			}
			return done;
		}
	}
}
