/*
 * Projects with the American polyconic and back. The forward is closed form for each point. The
 * inverse solves for latitude by Newton steps starting from A, then gets longitude from that
 * latitude and x. The inverse counts only the points it solves and leaves NaN for the rest, while
 * the forward returns n_in.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// American polyconic. parm[2] central meridian, parm[6] latitude of origin. Sphere and
	/// ellipsoid share the formulas (e2 = 0 on a sphere); the inverse iterates on latitude.
	/// </summary>
	internal class PePrjPolyconic
	{
		internal static PeProjListEntry vector =
			new PeProjListEntry(PeProjectionDefs.PE_PRJ_POLYCONIC, "ESRI", "10.1.0", "Polyconic",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				null);

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a = sph[0], e2 = sph[1], lam0 = parm[2];
			double M0 = PeMath.q(a, e2, parm[6]);
			for (int i = 0; i < n_in; i++)
			{
				double lam = PeMath.delta(coord[i, 0] - lam0);
				double phi = coord[i, 1];
				// ncot divides by tan φ, so the equator is handled on its own: it maps to the
				// straight line y = -M0 with x = aλ.
				if (PeMacros.PE_ZERO(phi))
				{
					coord[i, 0] = a * lam;
					coord[i, 1] = -M0;
					continue;
				}
				// λ = 10° at φ = 30° gives E = 5°.
				double E = lam * Math.Sin(phi);
				double ncot = PeMath.n(a, e2, phi) / Math.Tan(phi);
				coord[i, 0] = ncot * Math.Sin(E);
				coord[i, 1] = PeMath.q(a, e2, phi) - M0 + ncot * (1.0 - Math.Cos(E));
			}
			return n_in;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a = sph[0], e2 = sph[1], lam0 = parm[2];
			double M0 = PeMath.q(a, e2, parm[6]);
			int done = 0;
			for (int i = 0; i < n_in; i++)
			{
				double x = coord[i, 0], y = coord[i, 1];
				// The equator line is answered directly, because iterating from φ = A = 0 would
				// divide by tan φ and by sin 2φ.
				if (PeMacros.PE_EQ(y, -M0))
				{
					coord[i, 0] = PeMath.delta(x / a + lam0);
					coord[i, 1] = 0.0;
					done++;
					continue;
				}
				double A = (M0 + y) / a;
				double B = x * x / (a * a) + A * A;
				double phi = A;
				bool ok = false;
				for (int k = 0; k < 50; k++)
				{
					double s = Math.Sin(phi), s2 = Math.Sin(2.0 * phi);
					double w = Math.Sqrt(1.0 - e2 * s * s);
					double C = w * Math.Tan(phi);
					double Ma = PeMath.q(1.0, e2, phi);
					double Mp = (1.0 - e2) / (w * w * w);
					double num = A * (C * Ma + 1.0) - Ma - 0.5 * (Ma * Ma + B) * C;
					double den = e2 * s2 * (Ma * Ma + B - 2.0 * A * Ma) / (4.0 * C)
						+ (A - Ma) * (C * Mp - 2.0 / s2) - Mp;
					double step = num / den;
					phi -= step;
					// The iteration has converged once a step falls below 1e-12 radians; 50 steps
					// without that, or a result past a pole, give NaN.
					if (Math.Abs(step) < 1e-12) { ok = true; break; }
				}
				if (!ok || Math.Abs(phi) > PeDefs.PE_PI2)
				{
					coord[i, 0] = coord[i, 1] = double.NaN;
					continue;
				}
				double sp = Math.Sin(phi);
				double Cc = Math.Sqrt(1.0 - e2 * sp * sp) * Math.Tan(phi);
				// The argument is clamped so that rounding past ±1 does not make Asin return NaN.
				double arg = Math.Max(-1.0, Math.Min(1.0, x * Cc / a));
				coord[i, 0] = PeMath.delta(Math.Asin(arg) / sp + lam0);
				coord[i, 1] = phi;
				done++;
			}
			return done;
		}
	}
}
