/*
 * Miller cylindrical projection of a sphere of radius sph[0] with central meridian parm[2]. x is
 * proportional to the longitude offset. y applies a log of tan(π/4 + 0.4·lat) and divides by 0.8,
 * and the inverse undoes both steps. Every row is converted in place and counted.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PePrjMillerCylindrical
	{
		internal static PeProjListEntry vector = new PeProjListEntry(43003, "ESRI", "10.1.0", "Miller_Cylindrical", new PeProjectionFunction(PePrjMillerCylindrical.forward), new PeProjectionFunction(PePrjMillerCylindrical.inverse), null);

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			/* Variables */
			double a = sph[0];
			double r_lon_c;
			double lat, lon, x, y;
			int i;
			int count = 0;

			/* End declarations */

			r_lon_c = parm[2];
			for (i = 0; i < n_in; i++)
			{
				lat = coord[i, 1];
				lon = PeMath.delta(coord[i, 0] - r_lon_c);
				x = a * lon;
				// Example: lat 0 gives tan(π/4) = 1, so y = 0. lat π/4 gives tan of about 63°,
				// which is 1.9626, and so y ≈ 0.843·a.
				y = a * Math.Log(Math.Tan(0.785398163397448309600 + 0.400 * lat)) / 0.800;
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
			double r_lon_c;
			double lat, lon, x, y, t;
			int i;
			int count = 0;
			/* End declarations */
			r_lon_c = parm[2];

			for (i = 0; i < n_in; i++)
			{
				x = coord[i, 0];
				y = coord[i, 1];
				t = System.Math.Atan(Math.Exp(0.8 * y / a));
				// The subtracted constant is π/4 divided by 0.4. Subtracting it after dividing t
				// by 0.4 removes the forward offset.
				lat = t / 0.4 - 1.96349540849362069759;
				lon = x / a;
				coord[i, 1] = lat;
				coord[i, 0] = PeMath.delta(lon + r_lon_c);
				count++;
			}

			return (count);
		}
	}
}
