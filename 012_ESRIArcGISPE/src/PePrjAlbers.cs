/*
 * Projects with the Albers equal-area conic and back. constants derives n, C, rho0 and the polar q
 * from the standard parallels and latitude of origin. forward and inverse read these from dconst,
 * or rebuild them when dconst is null and return 0 if the parameters are rejected. The inverse
 * recovers q from rho and turns q/qp into latitude by way of the authalic latitude in beta_to_phi.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Albers equal-area conic. parm[2] central meridian, parm[3] and parm[4] standard parallels,
	/// parm[6] latitude of origin, parm[5] scale factor. One set of formulas serves the sphere
	/// (e2 = 0, where q = 2 sin φ) and the ellipsoid.
	/// dconst: 0 n, 1 C, 2 rho0, 3 q at the pole.
	/// </summary>
	internal class PePrjAlbers
	{
		internal static PeProjListEntry vector =
			new PeProjListEntry(PeProjectionDefs.PE_PRJ_ALBERS, "ESRI", "10.1.0", "Albers",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));

		private static double q(double e2, double phi)
		{
			return PeMath.qa(e2, phi);
		}

		internal static PeConstants constants(double[] sph, double[] parm)
		{
			double e2 = sph[1];
			double phi1 = parm[3], phi2 = parm[4], phi0 = parm[6];
			// Parallels symmetric about the equator would make n zero, and parallels past a pole
			// are out of range, so both give null.
			if (PeMacros.PE_EQ(phi1, -phi2) || PeMacros.PE_GT(Math.Abs(phi1), PeDefs.PE_PI2) || PeMacros.PE_GT(Math.Abs(phi2), PeDefs.PE_PI2))
				return null;
			double m1 = Math.Cos(phi1) / PeMath.w(e2, phi1);
			double m2 = Math.Cos(phi2) / PeMath.w(e2, phi2);
			double q1 = q(e2, phi1), q2 = q(e2, phi2), q0 = q(e2, phi0);
			// Equal parallels take n = sin φ1, so both at 30° give n = 0.5; a zero n is refused
			// because rho divides by it.
			double n = PeMacros.PE_EQ(phi1, phi2) ? Math.Sin(phi1) : (m1 * m1 - m2 * m2) / (q2 - q1);
			if (PeMacros.PE_ZERO(n))
				return null;
			double c = m1 * m1 + n * q1;
			PeConstants cons = new PeConstants();
			cons.ivals = new int[] { 0, 4 };
			cons.dvals = new double[4];
			cons.dvals[0] = n;
			cons.dvals[1] = c;
			// Max(0, …) keeps rounding near a pole from taking the square root of a small negative
			// number; forward does the same.
			cons.dvals[2] = sph[0] * Math.Sqrt(Math.Max(0.0, c - n * q0)) / n;
			cons.dvals[3] = q(e2, PeDefs.PE_PI2);
			return cons;
		}

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			if (dconst == null)
			{
				PeConstants cons = constants(sph, parm);
				if (cons == null) return 0;
				dconst = cons.getDvals();
			}
			double a = sph[0], e2 = sph[1], k0 = parm[5];
			double n = dconst[0], c = dconst[1], rho0 = dconst[2];
			for (int i = 0; i < n_in; i++)
			{
				double theta = n * PeMath.delta(coord[i, 0] - parm[2]);
				double rho = a * Math.Sqrt(Math.Max(0.0, c - n * q(e2, coord[i, 1]))) / n;
				coord[i, 0] = k0 * rho * Math.Sin(theta);
				coord[i, 1] = k0 * (rho0 - rho * Math.Cos(theta));
			}
			return n_in;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			if (dconst == null)
			{
				PeConstants cons = constants(sph, parm);
				if (cons == null) return 0;
				dconst = cons.getDvals();
			}
			double a = sph[0], e2 = sph[1], k0 = parm[5];
			double n = dconst[0], c = dconst[1], rho0 = dconst[2], qp = dconst[3];
			// With a negative n the cone opens south, and sgn flips rho and the atan2 arguments so
			// that theta keeps the sign of the longitude offset.
			double sgn = (n < 0.0) ? -1.0 : 1.0;
			for (int i = 0; i < n_in; i++)
			{
				double x = coord[i, 0] / k0, y = rho0 - coord[i, 1] / k0;
				double rho = sgn * Math.Sqrt(x * x + y * y);
				double theta = Math.Atan2(sgn * x, sgn * y);
				double qq = (c - rho * rho * n * n / (a * a)) / n;
				double r = qq / qp;
				// q/qp is the sine of the authalic latitude; the clamp stops rounding past ±1 from
				// making Asin return NaN.
				r = Math.Max(-1.0, Math.Min(1.0, r));
				coord[i, 0] = PeMath.delta(parm[2] + theta / n);
				coord[i, 1] = beta_to_phi(e2, Math.Asin(r));
			}
			return n_in;
		}

		private static double beta_to_phi(double e2, double beta)
		{
			// On the sphere authalic and geodetic latitude agree; otherwise the 18 series
			// constants are rebuilt on each call.
			if (e2 == 0.0) return beta;
			double[] dfi = new double[18];
			PeMath3.beta_authalic_constants(e2, dfi, 0);
			return PeMath3.beta_to_phi_wconst(e2, beta, dfi);
		}
	}
}
