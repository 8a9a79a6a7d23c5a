/*
 * Hammer-Aitoff projection of a sphere of radius sph[0] with central meridian parm[2], converting
 * coord rows in place and counting every row. The inverse recovers latitude in closed form. It
 * then picks one of three longitude formulas so that it never divides by y or uses an unbounded
 * tangent.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PePrjHammerAitoff
	{
		internal static PeProjListEntry vector = new PeProjListEntry(43044, "ESRI", "10.1.0", "Hammer_Aitoff", new PeProjectionFunction(PePrjHammerAitoff.forward), new PeProjectionFunction(PePrjHammerAitoff.inverse), null);

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			/* Variables */
			double a;
			double r_lon_c;
			double lon, lat, x, y, longitude_2, cosphi, temp_a, temp_b, temp;
			int i;
			int count = 0;
			/* End declarations */
			a = sph[0];
			r_lon_c = parm[2];
			for (i = 0; i < n_in; i++)
			{
				lon = PeMath.delta(coord[i, 0] - r_lon_c);
				lat = coord[i, 1];
				longitude_2 = lon / 2;
				cosphi = Math.Cos(lat);
				temp_a = cosphi * Math.Cos(longitude_2);
				// Example: latitude 0 with a longitude offset of 180° gives temp_a = 0 and a scale
				// of √2. That yields x = 2√2·a, which is the edge of the map.
				temp_b = 2 / (1 + temp_a);
				temp = Math.Sqrt(temp_b);
				temp_b = a * temp;
				x = 2 * temp_b * cosphi * Math.Sin(longitude_2);
				y = temp_b * Math.Sin(lat);
				coord[i, 0] = x;
				coord[i, 1] = y;
				count++;
			}
			return (count);
		}
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			/* Variables */
			double a = sph[0];
			double r_lon_c = parm[2];
			double lat, lon, x, y, zz, a2;
			int i;
			int count = 0;

			/* End declarations */
			for (i = 0; i < n_in; i++)
			{
				x = coord[i, 0];
				y = coord[i, 1];
				a2 = a * a;
				lat = Math.Asin(y / (4 * a2) * Math.Sqrt(16 * a2 - 4 * y * y - x * x));
				// On the equator y is zero, and the general formula below would divide by it.
				if (PeMacros.PE_ZERO(y))
				{
					lon = 4 * Math.Asin(x / (4 * a));
				}
				else if (!PeMacros.PE_EQ(PeMacros.PE_ABS(lat), 1.5707963267948966))
				{
					lon = 2 * Math.Asin(x / (2 * y) * Math.Tan(lat));
				}
				else
				{
					// At a pole tan(lat) is unbounded, so the longitude offset is set to 0.
					lon = 0.0;
				}
				coord[i, 0] = PeMath.delta(lon + r_lon_c);
				coord[i, 1] = lat;
				count++;
			}
			return (count);
		}
	}
}
