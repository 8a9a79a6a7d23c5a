using System;

namespace ESRI.ArcGIS.PE
{
	class PePrjWinkelI
	{
		/**
		 * PeProjListEntry for this projection
		 */
		internal static PeProjListEntry vector = new PeProjListEntry(
			43018,
			"ESRI",
			"10.1.0",
			"Winkel_I",
			new PeProjectionFunction(forward), // forward function
			new PeProjectionFunction(inverse), // inverse function
			null); // const function

		/**
		 * Geodetic point to projection
		 * @param sph
		 * sphere constants of ellipsoid
		 * @param parm
		 * projection parameter values
		 * @param n_in
		 * number of points
		 * @param coord
		 * input/output coordinate pairs
		 * @param iconst
		 * integer constants
		 * @param dconst
		 * double constants
		 * @return
		 * number of points processed
		 */
	  internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) 
		{
			double r, d, p, f, xl;
			int n = 0;

			r = sph[0];

			xl = parm[2];
			f = parm[3];

			for (int i = 0; i < n_in; ++i) 
			{
				d = coord[i, 1];
				// The longitude offset is normalized by delta before scaling so points across the
				// antimeridian wrap.
				p = PeMath.delta(coord[i, 0] - xl);
				// x averages the cosine of the standard parallel with that of the latitude; with f
				// = 0 at the equator x = r * p.
				coord[i, 0] = r * p * (Math.Cos(f)+Math.Cos(d)) / 2d;
				coord[i, 1] = r * d;
				++n;
			}

			return n;
		}

		/**
		 * Projection point to geodetic
		 * @param sph
		 * sphere constants of ellipsoid
		 * @param parm
		 * projection parameter values
		 * @param n_in
		 * number of points
		 * @param coord
		 * input/output coordinate pairs
		 * @param iconst
		 * integer constants
		 * @param dconst
		 * double constants
		 * @return
		 * number of points processed
		 */
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) 
		{
			double r, d, lam, f, xl;
			double x, y;
			int n = 0;

			r = sph[0];

			xl = parm[2];

			f = parm[3];

			for (int i = 0; i < n_in; ++i) 
			{
				x = coord[i, 0];
				y = coord[i, 1];

				d = y / r;
				// Divides by cos(f) + cos(d); this is zero only when both angles are at a pole,
				// giving an infinite or NaN longitude.
				lam = 2d*x / (r*(Math.Cos(f)+Math.Cos(d)));

				coord[i, 1] = d;
				coord[i, 0] = PeMath.delta(lam + xl);
				++n;
			}

			return n;
		}
	}
}
