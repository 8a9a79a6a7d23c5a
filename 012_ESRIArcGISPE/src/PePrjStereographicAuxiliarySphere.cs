/*
 * Projects stereographically onto a sphere derived from the ellipsoid by passing the ordinary
 * stereographic transforms a spheroid of one radius and zero eccentricity squared. For the
 * authalic-latitude choice on a true ellipsoid, forward first converts each point's latitude and
 * the latitude parameter parm[6] to authalic latitudes. Inverse converts the resulting latitudes
 * back. No constants are kept, so every call derives the sphere again.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Stereographic on an auxiliary sphere. parm[12] picks the sphere: 0 semi-major axis,
	/// 1 semi-minor axis, 2 authalic radius, 3 authalic radius with authalic latitudes.
	/// </summary>
	internal class PePrjStereographicAuxiliarySphere
	{
		internal static PeProjListEntry vector =
			new PeProjListEntry(PeProjectionDefs.PE_PRJ_STEREOGRAPHIC_AUXS, "ESRI", "10.1.0", "Stereographic_Auxiliary_Sphere",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				null);

		private static double[] sphere(double[] sph, double[] parm, out double[] dfi)
		{
			double a = sph[0], e2 = sph[1];
			dfi = null;
			double r;
			// Adding 0.001 before truncating keeps a stored 2.9999… selecting case 3. Any value
			// other than 1, 2 or 3 falls back to the semi-major axis.
			switch ((int)(parm[12] + 0.001))
			{
				// Semi-minor axis: b = a·√(1 − e²).
				case 1: r = a * Math.Sqrt(1.0 - e2); break;
				case 2: r = PeMath.auth_r(a, e2); break;
				case 3:
					r = PeMath.auth_r(a, e2);
					// On a sphere the authalic latitude equals the geodetic one, so dfi stays null
					// and both transforms skip the latitude conversion.
					if (!PeMacros.PE_SPHERE(e2))
					{
						dfi = new double[18];
						PeMath3.beta_authalic_constants(e2, dfi, 0);
					}
					break;
				default: r = a; break;
			}
			return new double[] { r, 0.0 };
		}

		private static double[] sphereParm(double[] sph, double[] parm, double[] dfi)
		{
			// The clone keeps the geodetic latitude in the caller's parm[6] while the copy carries
			// the authalic one.
			double[] p = (double[])parm.Clone();
			if (dfi != null)
				p[6] = PeMath3.phi_to_beta_wconst(sph[1], parm[6], dfi);
			return p;
		}

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double[] dfi;
			double[] s = sphere(sph, parm, out dfi);
			if (dfi != null)
				for (int i = 0; i < n_in; i++)
					coord[i, 1] = PeMath3.phi_to_beta_wconst(sph[1], coord[i, 1], dfi);
			return PePrjStereographic.forward(s, sphereParm(sph, parm, dfi), n_in, coord, null, null);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double[] dfi;
			double[] s = sphere(sph, parm, out dfi);
			int n = PePrjStereographic.inverse(s, sphereParm(sph, parm, dfi), n_in, coord, null, null);
			// The conversion back runs after the inverse because the stereographic inverse yields
			// authalic latitudes.
			if (dfi != null)
				for (int i = 0; i < n_in; i++)
					coord[i, 1] = PeMath3.beta_to_phi_wconst(sph[1], coord[i, 1], dfi);
			return n;
		}
	}
}
