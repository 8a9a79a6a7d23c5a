/*
 * Projects longitude and latitude in radians to Robinson x and y and back, using tables of
 * multipliers sampled every 5 degrees of latitude. constants derives two scale factors from the
 * ellipsoid. forward and inverse take those factors from dconst, or rebuild them when dconst is
 * null, and then rewrite each coord row in place. Both read the tables through interpolate, and
 * inverse finds latitude by bisection on the y table.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	class PePrjRobinson
	{
		/// <summary>
		/// π/36, the 5 degree step between the rows of the latitude tables.
		/// </summary>
		const double PI36	= 0.08726646259971647;
		const double ROB1	= 0.8487;
		const double ROB2	= 0.5072;

		/// <summary>
		/// Registers the routines under code 43030, so callers can compute dconst once with
		/// constants and pass it to forward and inverse.
		/// </summary>
		internal static PeProjListEntry vector = new PeProjListEntry(
			43030,
			"ESRI",
			"10.1.0",
			"Robinson",
			new PeProjectionFunction(forward), // forward function
			new PeProjectionFunction(inverse), // inverse function
			new PePCSConstFunction(constants)); // const function
 
		/// <summary>
		/// Returns n_in rows converted, or 0 if constants returns null.
		/// </summary>
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) 
		{
			PeConstants c = null;
			double x, y, px, py, lon, lat, xl, d;
			// Row 0 sits at -5 degrees and mirrors row 2, with the same FCOS value and the SINE
			// value negated, so that latitudes below 5 degrees have a node on both sides.
			double[] switchOVal = { -PI36, 0.0, PI36, 2.0 * PI36,		// in radians
			3.0 * PI36, 4.0 * PI36, 5.0 * PI36, 
			6.0 * PI36, 7.0 * PI36, 8.0 * PI36, 
			9.0 * PI36, 10.0 * PI36, 11.0 * PI36, 
			12.0 * PI36, 13.0 * PI36, 14.0 * PI36, 
			15.0 * PI36, 16.0 * PI36, 17.0 * PI36, 
			Math.PI / 2.0 };
			double[] switchFCOS = {	0.9986, 1.0, 0.9986, 0.9954, 0.99,
			0.9822, 0.9730, 0.96, 0.9427, 0.9216, 
			0.8962, 0.8679, 0.835, 0.7986, 0.7597, 
			0.7186, 0.6732, 0.6213, 0.5722, 0.5322 };
			double[] switchSINE = { -0.062, 0.0, 0.062, 0.124,	// multipliers
				0.186, 0.248, 0.31, 0.372, 0.434, 0.4958, 
				0.5571, 0.6176, 0.6769, 0.7346, 0.7903, 
				0.8435, 0.8936, 0.9394, 0.9761, 1.0 };
			int nv = 20;
			int n = 0;

			xl = parm[2];
			// do we have the constants
			if (dconst == null) 
			{
				c = constants(sph, parm);
				if (c == null) return 0;
				dconst = c.getDvals();
				iconst = c.getIvals();
			}

			double[] ba = dconst;

			x = ba[1];
			y = ba[2];

			for (int i = 0; i < n_in; ++i) 
			{
				lat = coord[i, 1];
				lon = PeMath.delta(coord[i, 0] - xl);

				d = PeMacros.PE_ABS(lat);
				// The tables are read with the absolute latitude and the sign is put back
				// afterwards. Example with scales from a 6371000 radius: latitude 0 and longitude
				// π give px ≈ 5407078·π ≈ 1.699e7.
				px = x * lon * interpolate(switchOVal, switchFCOS, nv, d);
				py = y * interpolate(switchOVal, switchSINE, nv, d);
				py = (lat < 0.0) ? -py : py;

				coord[i, 0] = px;
				coord[i, 1] = py;
				++n;
			}

			return n;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) 
		{
			PeConstants c = null;
			double d, t, lp, p1, p2, lat, x, y, z, xl;
			double[] switchOVal = { -PI36, 0.0, PI36, 2.0 * PI36,		// in radians
			3.0 * PI36, 4.0 * PI36, 5.0 * PI36, 
			6.0 * PI36, 7.0 * PI36, 8.0 * PI36, 
			9.0 * PI36, 10.0 * PI36, 11.0 * PI36, 
			12.0 * PI36, 13.0 * PI36, 14.0 * PI36, 
			15.0 * PI36, 16.0 * PI36, 17.0 * PI36, 
			Math.PI / 2.0 };
			double[] switchFCOS = {	0.9986, 1.0, 0.9986, 0.9954, 0.99,
			0.9822, 0.9730, 0.96, 0.9427, 0.9216, 0.8962,
			0.8679, 0.8350, 0.7986, 0.7597, 0.7186, 0.6732,
			0.6213, 0.5722, 0.5322 };
			double[] switchSINE = { -0.062, 0.0, 0.062, 0.124,	// multipliers
				0.186, 0.248, 0.31, 0.372, 0.434, 0.4958, 
				0.5571, 0.6176, 0.6769, 0.7346, 0.7903, 
				0.8435, 0.8936, 0.9394, 0.9761, 1.0 };
			int nv = 20;
			int n = 0;

			xl = parm[2];

			if (dconst == null) 
			{
				c = constants(sph, parm);
				if (c == null) return 0;
				dconst = c.getDvals();
				iconst = c.getIvals();
			}

			double[] ba = dconst;
			x = ba[1];
			y = ba[2];

			for (int i = 0; i < n_in; ++i) 
			{
				p1 = coord[i, 0];
				p2 = coord[i, 1];
				// t is the table multiplier needed to reach the absolute value of y; at the pole y
				// equals ba[2], so t is 1.0.
				t = PeMacros.PE_ABS(p2) / y;
				z = 0.0;
				lat = Math.PI / 2.0;
				// This bisection on [0, π/2] depends on the SINE table rising with latitude. Each
				// pass halves the bracket until either the difference or the bracket width passes
				// PE_EQ.
				while (true) 
				{
					lp = (z + lat) / 2.0;
					d = interpolate(switchOVal, switchSINE, nv, lp) - t;

					if ((PeMacros.PE_EQ(d, 0.0)) ||
						((PeMacros.PE_EQ(z, lat))))
					{
						break;
					}

					if (d < 0.0) 
					{
						z = lp;
					}
					else 
					{
						lat = lp;
					}
				}

				lat = (p2 >= 0.0) ? lp : -lp;
				// Divides out the same FCOS factor that forward applied at this latitude.
				lp = p1 / (x * interpolate(switchOVal, switchFCOS, nv, lp));

				// go around the merdian truncation
				if (xl == 0.0 && PeMacros.PE_ABS(lp) > Math.PI) 
				{
					// Only when parm[2] is zero, and the excess over π is below 1e-15, is lp
					// replaced by PE_SGN(Math.PI, lp); larger values go to PeMath.delta unchanged.
					lp = 
						(PeMacros.PE_ABS(lp) - Math.PI < 1e-15) ? PeMacros.PE_SGN(Math.PI, lp):	lp;
				}

				coord[i, 1] = lat;
				coord[i, 0] = PeMath.delta(lp + xl);
				++n;
			}

			return n;
		}

		internal static PeConstants constants(double[] sph, double[] parm) 
		{
			PeConstants c = new PeConstants();
			double r, es;
			double values, x, y;
			int n_iconst = 2, n_dconst = 3;

			c.ivals = new int[n_iconst];
			c.dvals = new double[n_dconst];


			c.ivals[0] = n_iconst;	// assign size value
			c.ivals[1] = n_dconst;	// assign size value


			r = sph[0];	// initialize local values
			es = sph[1];
			// dvals[0] keeps the authalic radius, and ivals holds the lengths of the two arrays.
			values = PeMath.auth_r(r, es);	// establish authalic r
			x = values * ROB1;
			// With a radius of 6371000, x ≈ 5407078 and y ≈ 8.62e6, which is the y of the pole.
			y = values * ROB1 * ROB2 * Math.PI;


			c.dvals[0] = values;	// assign values

			c.dvals[1] = x;	// assign values
			c.dvals[2] = y;	// assign values


			return c;
		}

		/// <summary>
		/// Quadratic three-point interpolation. It finds the first node i from 2 upward with u ≤
		/// x[i] and sets t = (u − x[i−1]) / (x[i] − x[i−1]). It then weights f[i−2], f[i−1] and
		/// f[i] by t(t−1)/2, (1−t)(1+t) and t(t+1)/2, which sum to 1. At 2.5 degrees, t = 0.5, the
		/// weights are −0.125, 0.75 and 0.375, and SINE gives 0.031.
		/// </summary>
		internal static double interpolate(double[] x, double[] f, int n, double u) 
		{
			double v;
			int i;

			for (i = 2; i < n; ++i) 
			{
				if (u <= x[i]) 
				{
					double t;
					t = (u - x[i - 1]) / (x[i] - x[i - 1]);
					v = t * (t - 1.0) / 2.0 * f[i-2] + 
						(1.0 - t) * (1.0 + t) * f[i-1] + 
						t * (t + 1.0) / 2.0 * f[i];
					return v;
				}
			}
			// Inputs above the last node get the last table value.
			return f[n - 1];
		}

	}
}
