/*
 * Projects with the Bonne projection and back, reading only the central meridian and standard
 * parallel and taking no precomputed constants. A zero standard parallel switches both directions
 * to sinusoidal formulas. Otherwise points lie on circles of radius rho about (0, am1), where am1
 * = a·m1/sin φ1. The inverse marks points it cannot place with NaN, yet both directions return
 * n_in.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Bonne pseudoconic. parm[2] central meridian, parm[3] standard parallel; a standard parallel
	/// of 0 gives the sinusoidal. Sphere and ellipsoid share the formulas (e2 = 0 on a sphere).
	/// </summary>
	internal class PePrjBonne
	{
		internal static PeProjListEntry vector =
			new PeProjListEntry(PeProjectionDefs.PE_PRJ_BONNE, "ESRI", "10.1.0", "Bonne",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				null);

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a = sph[0], e2 = sph[1], lam0 = parm[2], phi1 = parm[3];
			bool sinusoidal = PeMacros.PE_ZERO(phi1);
			double m1 = Math.Cos(phi1) / PeMath.w(e2, phi1);
			double am1 = sinusoidal ? 0.0 : a * m1 / Math.Sin(phi1);
			double M1 = PeMath.q(a, e2, phi1);
			for (int i = 0; i < n_in; i++)
			{
				double lam = PeMath.delta(coord[i, 0] - lam0);
				double phi = coord[i, 1];
				double m = Math.Cos(phi) / PeMath.w(e2, phi);
				double M = PeMath.q(a, e2, phi);
				if (sinusoidal)
				{
					coord[i, 0] = a * m * lam;
					coord[i, 1] = M;
					continue;
				}
				double rho = am1 + M1 - M;
				// At the centre rho is zero, so E is set to 0 instead of dividing, which puts the
				// point at (0, am1).
				double E = PeMacros.PE_ZERO(rho) ? 0.0 : a * m * lam / rho;
				coord[i, 0] = rho * Math.Sin(E);
				coord[i, 1] = am1 - rho * Math.Cos(E);
			}
			return n_in;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a = sph[0], e2 = sph[1], lam0 = parm[2], phi1 = parm[3];
			bool sinusoidal = PeMacros.PE_ZERO(phi1);
			double m1 = Math.Cos(phi1) / PeMath.w(e2, phi1);
			double am1 = sinusoidal ? 0.0 : a * m1 / Math.Sin(phi1);
			double M1 = PeMath.q(a, e2, phi1);
			double q90 = PeMath.q90(a, e2);
			// A southern standard parallel makes am1 negative, and sgn flips rho and the atan2
			// arguments to match.
			double sgn = (phi1 < 0.0) ? -1.0 : 1.0;
			for (int i = 0; i < n_in; i++)
			{
				double x = coord[i, 0], y = coord[i, 1];
				double M, lam;
				double phi;
				if (sinusoidal)
				{
					M = y;
					phi = PeMath.mu_to_phi(e2, PeDefs.PE_PI2 * M / q90);
					double mm = Math.Cos(phi) / PeMath.w(e2, phi);
					// Where mm is zero, at a pole, longitude is undefined and is set to 0.
					lam = PeMacros.PE_ZERO(mm) ? 0.0 : x / (a * mm);
				}
				else
				{
					double rho = sgn * Math.Sqrt(x * x + (am1 - y) * (am1 - y));
					M = am1 + M1 - rho;
					phi = PeMath.mu_to_phi(e2, PeDefs.PE_PI2 * M / q90);
					double mm = Math.Cos(phi) / PeMath.w(e2, phi);
					lam = PeMacros.PE_ZERO(mm) ? 0.0 : rho * Math.Atan2(sgn * x, sgn * (am1 - y)) / (a * mm);
				}
				// Points outside the outline come out past π in longitude or past π/2 in latitude
				// and become NaN.
				if (Math.Abs(phi) > PeDefs.PE_PI2 || Math.Abs(lam) > PeDefs.PE_PI + PeDefs.PE_EPS)
				{
					coord[i, 0] = coord[i, 1] = double.NaN;
					continue;
				}
				coord[i, 0] = PeMath.delta(lam + lam0);
				coord[i, 1] = phi;
			}
			return n_in;
		}
	}
}
