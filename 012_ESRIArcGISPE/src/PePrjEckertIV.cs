/*
 * Eckert IV on a sphere of radius sph[0] with central meridian parm[2]. It transforms coord rows
 * in place: column 0 holds longitude or x, column 1 holds latitude or y, and angles are in radians
 * as fed to Math.Sin. The forward pass finds an auxiliary angle as the root of fun through
 * PeMath.zeroin, then scales that angle's sine and cosine. The inverse evaluates the same equation
 * directly, so it needs no root search. Both return the number of rows converted, which here is
 * every row.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PePrjEckertIV
	{
		internal static PeProjListEntry vector = new PeProjListEntry(43012, "ESRI", "10.1.0", "Eckert_IV", new PeProjectionFunction(PePrjEckertIV.forward), new PeProjectionFunction(PePrjEckertIV.inverse), null);

		private const double ECKIV1 = 1.772453850905516;
		private const double ECKIV2 = 2.6723758443732786;

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double radius, r_lon_c;
			double lam, phi, x, y;
			int i;
			int count = 0;
			double[] args = new double[1];

			radius = sph[0];
			r_lon_c = parm[2];
			for (i = 0; i < n_in; ++i)
			{
				phi = coord[i, 1];
				lam = PeMath.delta(coord[i, 0] - r_lon_c);
				// args[0] is the right-hand side that fun subtracts. The root is sought for |phi|,
				// and PE_SGN with the original coord[i, 1] then puts the hemisphere back; from
				// here on phi holds the auxiliary angle, not latitude.
				args[0] = 3.5707963267948966 * Math.Sin(PeMacros.PE_ABS(phi));
				phi = PeMath.zeroin(args, PePrjEckertIV.fun);
				phi = PeMacros.PE_SGN(phi, coord[i, 1]);
				x = 2 * radius * (1 + Math.Cos(phi)) * lam / 4.736662856426298;
				y = 2 * radius * Math.Sin(phi) * 0.6632502140885012;
				coord[i, 0] = x;
				coord[i, 1] = y;
				count++;
			}
			return (count);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			/* Variables */
			double radius;
			double r_lon_c;
			double lam, phi, x, y, ab, dd;
			int i;
			int count = 0;

			/* End declarations */


			radius = sph[0];
			r_lon_c = parm[2];

			for (i = 0; i < n_in; ++i)
			{
				x = coord[i, 0];
				y = coord[i, 1];
				ab = ECKIV2 * y / (2 * radius * ECKIV1);
				// Clamping to [-1, 1] keeps Asin in range for points lying just outside the map
				// edge.
				ab = PeMacros.PE_ABS(ab) <= 1 ? ab : ab > 0 ? 1 : -1;
				dd = Math.Asin(ab);
				double alc = Math.Cos(dd);
				// This evaluates fun's left side at the auxiliary angle dd, which gives the sine
				// of latitude. alc is cos(dd) and is at least 0, so the longitude divisor 1 + alc
				// is at least 1.
				ab = (dd + ab * alc + 2 * ab) / 3.5707963267948966;
				ab = PeMacros.PE_ABS(ab) <= 1 ? ab : ab > 0 ? 1 : -1;
				phi = Math.Asin(ab);
				lam = 4.736662856426298 * x / (2 * radius * (1 + alc));
				coord[i, 1] = phi;
				coord[i, 0] = PeMath.delta(lam + r_lon_c);
				++count;
			}
			return (count);
		}

		internal static double fun(double x, double[] args)
		{
			double sinx = Math.Sin(x);
			double cosx = Math.Cos(x);
			return (x + sinx * cosx + 2 * sinx - args[0]);
		}
	}
}
