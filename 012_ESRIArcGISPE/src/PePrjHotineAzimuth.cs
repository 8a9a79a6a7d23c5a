/*
 * Projects points between geographic coordinates and an ellipsoidal oblique Mercator grid. The
 * grid's central line is fixed by a center latitude (parm[11]), a center longitude (parm[10]) and
 * an azimuth (parm[7]), and it is scaled by parm[5]. forward and inverse either unpack precomputed
 * values from dconst or derive the same values from sph and parm. Each then transforms coord in
 * place, row by row. constants does that derivation once and packs it into the dconst layout both
 * methods read, with conformal-latitude coefficients stored from index 11 onward.
 */
using System;

namespace ESRI.ArcGIS.PE
{

	class PePrjHotineAzimuth
	{
		/// <summary>
		/// Radians by which a center latitude lying on a pole is pulled back toward the equator, so
		/// its cosine and isometric latitude stay finite.
		/// </summary>
		const double PHI_DELTA = 2e-07;

		/// <summary>
		/// Converts n_in rows of coord in place, from (longitude, latitude) in radians to (x, y),
		/// and returns n_in because every row is counted. x is the across-line value from the atanh
		/// form and y is the along-line value from atan2.
		/// </summary>
		internal static int forward(double[] sph,
									double[] parm,
									int n_in,
									double[,] coord,
									int[] iconst,
									double[] dconst)
		{
			double x, y, w;
			double a, b, t;
			double half_gamma, slat, delam, x0, lonc;
			double gamma = 0.0;
			double c, d, sincos;
			double prmd, prmc, prmn;
			double al, g;
			double vv, cosvv, sinvv;
			double[] cosp_to_taneps2;

			b = sph[1];
			// Layout matches constants: 0 B, 1 offset prmd, 2 origin longitude, 3 sin γ, 4 cos γ,
			// 8 γ/2, 9 scale d. Here prmc holds the origin longitude, not parm[5].
			if (dconst != null) // values were pre-calculated
			{
				prmn = dconst[0];
				prmd = dconst[1];
				prmc = dconst[2];
				slat = dconst[3];
				c = dconst[4];
				half_gamma = dconst[8];
				d = dconst[9];
				gamma = 2.0 * half_gamma;
				// dconst must hold more than 11 values, since its tail from index 11 is the
				// conformal-latitude coefficient table.
				cosp_to_taneps2 = new double[dconst.Length - 11];
				Array.Copy(dconst, 11, cosp_to_taneps2, 0, dconst.Length - 11);
			}
			else
			{
				a = sph[0];
				prmc = parm[5];
				lonc = parm[10];
				al = parm[11];
				g = parm[7];

				// A center on a pole is nudged by PHI_DELTA and the line is re-expressed. For the
				// north pole the center longitude becomes azimuth + π and the azimuth becomes 0;
				// for the south pole the longitude becomes the azimuth and the azimuth becomes π.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(al), PeDefs.PE_PI2))
				{
					al = PeMacros.PE_SGN(PeDefs.PE_PI2 - PHI_DELTA, al);
					lonc = al > 0 ? PeMath.delta(g + Math.PI) : PeMath.delta(g);
					g = al > 0 ? 0.0 : Math.PI;
				}

				// Folds the azimuth into [-π/2, π/2]: a value near ±π/2 snaps to π/2, and one
				// beyond it loses π, so 2.5 becomes 2.5 − π ≈ −0.64, because a line and its
				// reverse share one azimuth modulo π.
				g = PeMath.delta(g);
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(g), PeDefs.PE_PI2))
				{
					g = PeDefs.PE_PI2;
				}
				else
				{
					if (PeMacros.PE_ABS(g) > PeDefs.PE_PI2)
						g -= PeMacros.PE_SGN(Math.PI, g);
				}

				sincos = Math.Cos(al);
				cosvv = sincos;
				sinvv = Math.Sin(al);

				cosp_to_taneps2 = new double[18];
				PeMath3.chi_conformal_constants(b, cosp_to_taneps2, 1);

				// B = sqrt(1 + e²cos⁴φc/(1 − e²)), with sph[1] used as e². t is A = B·a·sqrt(1 −
				// e²)/(1 − e² sin²φc).
				prmn = Math.Sqrt(1.0 + b * sincos * sincos * sincos * sincos / (1 - b));
				t = prmn * a * Math.Sqrt(1.0 - b) / (1.0 - b * sinvv * sinvv);
				// Isometric latitude of the center, ln tan(π/4 + χ/2), taken from its conformal
				// latitude χ; it is zero at the equator.
				delam = (al == 0)
					? 0
					: Math.Log(Math.Tan(PeDefs.PE_PI4 + PeMath3.phi_to_chi_wconst(b, al, cosp_to_taneps2) / 2));
				vv = prmn * delam;

				// x0 = A·w/(a·cos φc). Clamping it to at least 1 keeps sqrt(x0² − 1) real and
				// keeps asin(sin g / x0) in its domain. prmd is ±acosh(x0), signed like the center
				// latitude, minus B times the center isometric latitude.
				x0 = t / (a * cosvv / PeMath.w(b, al));
				x0 = (x0 < 1.0) ? 1.0 : x0;
				prmd = Math.Log(x0 + Math.Sqrt(x0 * x0 - 1.0)) * PeMacros.PE_SGN(1.0, al) - vv;
				// d = A·parm[5]/B converts plane radians to linear units; inverse uses its
				// reciprocal.
				d = t * prmc / prmn;
				gamma = Math.Asin(Math.Sin(g) / x0);
				half_gamma = gamma / 2.0;
				// Exactly π/2 yields a cosine of 0 instead of a tiny rounding residue.
				c = (PeMacros.PE_ABS(gamma) == (PeDefs.PE_PI2)) ? 0.0 : Math.Cos(gamma);
				slat = Math.Sin(gamma);
				// The asin argument is clamped to [-1, 1]; prmc then becomes the origin longitude
				// used by the loop.
				sincos = Math.Sinh(vv + prmd) * Math.Tan(gamma);
				sincos = (PeMacros.PE_ABS(sincos) > 1.0) ? ((sincos < 0.0) ? -1.0 : 1.0) : sincos;
				prmc = PeMath.delta(lonc - Math.Asin(sincos) / prmn);
			}


			int itxt;
			int n = 0;
			for (itxt = 0; itxt < n_in; itxt++)
			{
				al = coord[itxt, 1];
				g = coord[itxt, 0];
				// A point on a pole has no finite isometric latitude, so y = d·latitude and x is
				// built from γ/2 alone; with γ = 0, x is 0.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(al), PeDefs.PE_PI2))
				{
					y = d * al;
					x = (gamma == 0)
						? 0
						: d * Math.Log(Math.Tan(PeDefs.PE_PI4 - half_gamma * PeMacros.PE_SGN(1, al)));
				}
				else
				{
					sincos = prmn * PeMath.delta(g - prmc);
					w = (al == 0)
						? 0
						: Math.Log(Math.Tan(PeDefs.PE_PI4 + PeMath3.phi_to_chi_wconst(b, al, cosp_to_taneps2) / 2));
					sinvv = prmn * w + prmd;
					cosvv = Math.Sinh(sinvv);
					y = d * Math.Atan2((c * cosvv + slat * Math.Sin(sincos)), Math.Cos(sincos));
					sincos = (c * Math.Sin(sincos) - slat * cosvv) / Math.Cosh(sinvv);
					x = d * 0.5 * Math.Log((1.0 + sincos) / (1.0 - sincos));
				}

				coord[itxt, 0] = x;
				coord[itxt, 1] = y;
				n++;
			}

			return n;
		}

		/// <summary>
		/// Converts n_in rows of coord in place, from (x, y) to (longitude, latitude) in radians,
		/// and returns n_in. It reads a different subset of the dconst layout than forward does.
		/// </summary>
		internal static int inverse(double[] sph,
									double[] parm,
									int n_in,
									double[,] coord,
									int[] iconst,
									double[] dconst)
		{
			double x, y, sincos, delam, w, t;
			double a, b, uu, clat, slat, delg, c, d, h;
			double prmd, prmc, prmn;
			double dd, al, ag, lonc;
			double f = 2.718281828459045;
			double[] chi_consts;

			b = sph[1];
			// From constants: 0 B, 1 prmd, 2 origin longitude, 3 sin γ, 4 cos γ, 10 1/d. Note that
			// h holds the sine of γ and slat holds its cosine.
			if (dconst != null) // values were pre-calculated
			{
				prmn = dconst[0];
				prmd = dconst[1];
				delg = dconst[2];
				h = dconst[3];
				slat = dconst[4];
				prmc = dconst[10];
				chi_consts = new double[dconst.Length - 11];
				Array.Copy(dconst, 11, chi_consts, 0, dconst.Length - 11);
			}
			else
			{
				a = sph[0];
				prmc = parm[5];
				lonc = parm[10];
				al = parm[11];
				ag = parm[7];

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(al), PeDefs.PE_PI2))
				{
					al = PeMacros.PE_SGN(PeDefs.PE_PI2 - PHI_DELTA, al);
					lonc = al > 0 ? PeMath.delta(ag + Math.PI) : PeMath.delta(ag);
					ag = al > 0 ? 0.0 : Math.PI;
				}

				ag = PeMath.delta(ag);
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(ag), PeDefs.PE_PI2))
				{
					ag = PeDefs.PE_PI2;
				}
				else
				{
					if (PeMacros.PE_ABS(ag) > PeDefs.PE_PI2)
						ag -= PeMacros.PE_SGN(Math.PI, ag);
				}

				dd = Math.Cos(al);
				delam = Math.Sin(al);

				prmn = Math.Sqrt(1.0 + b * dd * dd * dd * dd / (1.0 - b));
				t = prmn * a * Math.Sqrt(1.0 - b) / (1.0 - b * delam * delam);
				chi_consts = new double[18];
				PeMath3.chi_conformal_constants(b, chi_consts, 3);
				delam = (al == 0)
										? 0
										: Math.Log(Math.Tan(PeDefs.PE_PI4 + PeMath3.phi_to_chi_wconst(b, al, chi_consts) / 2));
				uu = prmn * delam;

				w = t / (a * dd / PeMath.w(b, al));
				w = (w < 1.0) ? 1.0 : w;
				prmd = Math.Log(w + Math.Sqrt(w * w - 1.0)) * PeMacros.PE_SGN(1.0, al) - uu;
				// prmc becomes B/(A·parm[5]), the reciprocal of forward's d, so the loop
				// multiplies instead of dividing.
				prmc = prmn / (t * prmc);
				// Here clat is γ; its cosine goes to slat and its sine to h, matching dconst[4]
				// and dconst[3].
				clat = Math.Asin(Math.Sin(ag) / w);
				slat = ((PeMacros.PE_ABS(clat) == PeDefs.PE_PI2))
						? 0.0
						: Math.Cos(clat);
				h = Math.Sin(clat);
				delam = Math.Sinh(uu + prmd) * Math.Tan(clat);
				delam = (PeMacros.PE_ABS(delam) > 1.0) ? ((delam < 0.0) ? -1.0 : 1.0) : delam;
				delg = PeMath.delta(lonc - Math.Asin(delam) / prmn);
			}

			int itxt;
			int n = 0;
			for (itxt = 0; itxt < n_in; itxt++)
			{
				dd = coord[itxt, 0];
				al = coord[itxt, 1];
				// Unscales to plane radians; for example, with 1/d = 1e-6, x = 500000 gives 0.5.
				y = al * prmc;
				x = dd * prmc;
				delam = Math.Sin(y);
				t = Math.Sinh(x);
				// The longitude offset comes from atan2 divided by B, is added to the origin
				// longitude and is then normalized.
				ag = Math.Atan2((delam * h + t * slat), Math.Cos(y)) / prmn;
				ag = PeMath.delta(delg + ag);
				// sincos is the value whose atanh equals B times the isometric latitude plus prmd.
				// At |sincos| ≥ 1 that atanh diverges, so the point is placed at the pole carrying
				// sincos's sign.
				sincos = (delam * slat - t * h) / Math.Cosh(x);
				if (PeMacros.PE_ABS(sincos) >= 1.0)
					al = PeMacros.PE_SGN(PeDefs.PE_PI2, sincos);
				else
				{
					// Removes prmd and B to get the isometric latitude d, then χ = 2·atan(e^d) −
					// π/2 (f is Euler's number), then converts conformal latitude to geodetic
					// latitude.
					d = (0.5 * Math.Log((1.0 + sincos) / (1.0 - sincos)) - prmd) / prmn;
					c = 2 * Math.Atan(Math.Pow(f, d)) - PeDefs.PE_PI2;
					al = PeMath3.chi_to_phi_wconst(b, c, chi_consts);
				}

				coord[itxt, 1] = al;
				coord[itxt, 0] = ag;
				n++;
			}
			return n;
		}

		/// <summary>
		/// dvals layout: 0 B, 1 prmd, 2 origin longitude, 3 sin γ, 4 cos γ, 5 sin and 6 cos of the
		/// folded azimuth, 7 center offset x0, 8 γ/2, 9 d, 10 1/d, 11–28 conformal coefficients.
		/// ivals holds the two array lengths.
		/// </summary>
		internal static PeConstants constants(double[] sph, double[] parm)
		{

			PeConstants ziob_const = new PeConstants();
			double a, b, sin_lco, cos_lco;
			double al, g, w, sinvv, delam, cosp, sincos;
			double prmd, prmc, prmn;
			double x0, D, N, Vv, cosal, sinal, dd, phi_prime_0, lam, lonc, lon0;
			double delta = PHI_DELTA;
			double[] psi = null;
			int len_int = 2;
			int len_dbl = 29;

			a = sph[0];
			b = sph[1];
			prmc = parm[5];
			al = parm[11];
			lonc = parm[10];
			g = parm[7];

			ziob_const.ivals = new int[len_int];
			ziob_const.dvals = new double[len_dbl];
			ziob_const.ivals[0] = len_int;
			ziob_const.ivals[1] = len_dbl;

			if (PeMacros.PE_EQ(PeMacros.PE_ABS(al), PeDefs.PE_PI2))
			{
				al = PeMacros.PE_SGN(PeDefs.PE_PI2 - delta, al);
				lonc = al > 0 ? PeMath.delta(g + Math.PI) : PeMath.delta(g);
				g = al > 0 ? 0.0 : Math.PI;
			}

			g = PeMath.delta(g);
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(g), PeDefs.PE_PI2))
			{
				g = PeDefs.PE_PI2;
			}
			else
			{
				if (PeMacros.PE_ABS(g) > PeDefs.PE_PI2)
					g -= PeMacros.PE_SGN(Math.PI, g);
			}

			cosp = Math.Cos(al);
			sinvv = Math.Sin(al);
			cosal = (PeMacros.PE_ABS(g) == (PeDefs.PE_PI2)) ? 0.0 : Math.Cos(g);
			sinal = Math.Sin(g);

			// Here N is B and prmn is B times the center isometric latitude, unlike forward, where
			// prmn is B itself.
			N = Math.Sqrt(1.0 + b * cosp * cosp * cosp * cosp / (1 - b));
			Vv = N * a * Math.Sqrt(1.0 - b) / (1.0 - b * sinvv * sinvv);

			// The coefficient table has 29 − 11 = 18 entries and is copied into dvals starting at
			// index 11.
			psi = new double[ziob_const.dvals.Length - 11];
			PeMath3.chi_conformal_constants(b, psi, 0);
			Array.Copy(psi, 0, ziob_const.dvals, 11, psi.Length);
			delam = (al == 0)
				? 0
				: Math.Log(Math.Tan(PeDefs.PE_PI4 + PeMath3.phi_to_chi_wconst(b, al, psi) / 2));
			prmn = N * delam;

			dd = Vv / (a * cosp / PeMath.w(b, al));
			dd = (dd < 1.0) ? 1.0 : dd;
			prmd = Math.Log(dd + Math.Sqrt(dd * dd - 1.0)) * PeMacros.PE_SGN(1.0, al) - prmn;

			D = Vv * prmc / N;
			phi_prime_0 = 1.0 / D;

			lam = Math.Asin(sinal / dd);
			// sin_lco holds γ/2, not a sine; forward reads it back as half_gamma.
			sin_lco = lam / 2.0;

			cos_lco = (PeMacros.PE_ABS(lam) == (PeDefs.PE_PI2)) ? 0.0 : Math.Cos(lam);
			sinvv = Math.Sin(lam);
			delam = Math.Sinh(prmn + prmd) * Math.Tan(lam);
			delam = PeMacros.PE_ABS(delam) > 1.0 ? (delam < 0.0 ? -1.0 : 1.0) : delam;
			lon0 = PeMath.delta(lonc - Math.Asin(delam) / N);

			// x0 is the along-line y that forward would give for the center point itself. When the
			// cosine of the azimuth is zero, A·parm[5]·Δλ is used instead of the atan2 form.
			if (PeMacros.PE_ZERO(cosal))
				x0 = Vv * prmc * PeMath.delta(lonc - lon0);
			else
			{
				delam = PeMath.delta(lonc - lon0);
				w = N * delam;
				sincos = Math.Sin(w);
				x0 = D * Math.Atan2(((cos_lco * Math.Sinh(prmn + prmd)) + sinvv * sincos), Math.Cos(w));
			}

			ziob_const.dvals[0] = N;
			ziob_const.dvals[1] = prmd;
			ziob_const.dvals[2] = lon0;
			ziob_const.dvals[3] = sinvv;
			ziob_const.dvals[4] = cos_lco;
			ziob_const.dvals[5] = sinal;
			ziob_const.dvals[6] = cosal;
			ziob_const.dvals[7] = x0;
			ziob_const.dvals[8] = sin_lco;
			ziob_const.dvals[9] = D;
			ziob_const.dvals[10] = phi_prime_0;

			return ziob_const;
		}

	}
}
