/*
 * Gives the Hotine oblique Mercator projection a grid whose origin is at the projection centre.
 * Forward runs the Hotine forward transform, subtracts the centre's u offset dconst[7] from the
 * second coordinate and rotates each pair by the angle that rotation picks. Inverse undoes the
 * rotation, adds the offset back and only then hands the points to the Hotine inverse. Both share
 * the Hotine constants and compute them on demand when dconst is null.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Rectified skew orthomorphic with the origin at the projection centre: the Hotine grid is
	/// shifted by the centre's u offset (dconst[7]) and then rotated as in the natural-origin
	/// variant (parm[14], or the skew angle when parm[14] is ±4π).
	/// </summary>
	internal class PePrjRectifiedSkewOrthomorphicCenter
	{
		internal static PeProjListEntry vector =
			new PeProjListEntry(PeProjectionDefs.PE_PRJ_RSO_CENTER, "ESRI", "10.1.0", "Rectified_Skew_Orthomorphic_Center",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));

		private static void rotation(double[] parm, double[] dconst, out double c, out double s)
		{
			double r = parm[14];
			// ±4π is used as a flag: cosine and sine then come from the precomputed dconst[4] and
			// dconst[3] instead of from parm[14].
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(r), Math.PI * 4))
			{
				c = dconst[4];
				s = dconst[3];
			}
			else
			{
				// An angle of exactly ±π/2 gets a cosine of exactly 0, where Math.Cos would leave
				// a tiny nonzero value.
				c = PeMacros.PE_ABS(r) == (Math.PI / 2) ? 0 : Math.Cos(r);
				s = Math.Sin(r);
			}
		}

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			if (dconst == null)
			{
				PeConstants P = constants(sph, parm);
				if (P == null) return 0;
				dconst = P.getDvals();
				iconst = P.getIvals();
			}
			double c, s;
			rotation(parm, dconst, out c, out s);
			double deltax = dconst[7];
			// The Hotine forward transform writes into coord in place, and the shift and rotation
			// below then run over all n_in rows.
			int n = PePrjHotineAzimuth.forward(sph, parm, n_in, coord, iconst, dconst);
			for (int i = 0; i < n_in; ++i)
			{
				double y = coord[i, 0];
				double x = coord[i, 1] - deltax;
				// Worked case: r = π/2 gives c = 0 and s = 1, so y = 2, x = 3 becomes (3, -2).
				coord[i, 0] = y * c + x * s;
				coord[i, 1] = x * c - y * s;
			}
			return n;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			if (dconst == null)
			{
				PeConstants P = constants(sph, parm);
				if (P == null) return 0;
				dconst = P.getDvals();
				iconst = P.getIvals();
			}
			double c, s;
			rotation(parm, dconst, out c, out s);
			double deltax = dconst[7];
			for (int i = 0; i < n_in; ++i)
			{
				double xx = coord[i, 0], yy = coord[i, 1];
				// This is the transpose of the forward rotation: (3, -2) with c = 0 and s = 1
				// returns 2 and 3, and deltax is then added back.
				coord[i, 0] = xx * c - yy * s;
				coord[i, 1] = yy * c + xx * s + deltax;
			}
			return PePrjHotineAzimuth.inverse(sph, parm, n_in, coord, iconst, dconst);
		}

		internal static PeConstants constants(double[] sph, double[] parm)
		{
			return PePrjHotineAzimuth.constants(sph, parm);
		}
	}
}
