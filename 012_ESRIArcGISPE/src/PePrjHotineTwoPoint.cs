/*
 * Implements a two-point oblique Mercator from sph[0] and sph[1], the points (parm[8], parm[3])
 * and (parm[9], parm[4]), origin latitude parm[11] and scale parm[5]. constants derives the
 * projection values once into a 29-entry array. forward and inverse either read that array or,
 * when dconst is null, recompute the same values inline. Both rewrite coord in place, with column
 * 0 as longitude or x and column 1 as latitude or y. They return the point count, or 0 when the
 * two points coincide or sit on the same pole.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PePrjHotineTwoPoint
	{
		/// <summary>
		/// Latitudes exactly at a pole are pulled in by this many radians, which keeps tan and log
		/// finite in the conformal-latitude terms.
		/// </summary>
		private const double PHI_DELTA = 2e-7;

		//----------------------------------------------------------------------
		// Hotine_Oblique_Mercator_Two_Point
		//----------------------------------------------------------------------

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double fa12, fa, sphr, sinphr, cosphr, sinxc;
			double lat0, sinlat0, coslat0, lat1, lat2, lon1, lon2, k0, lat, lon;
			double fb, fc, fg, fh, fj, fk, fl, fm, fn, fo;
			double tmp3, fom, tau, whk, whcp, whsp, xv, yv;
			double[] chic_cons = null;
			double[] chic_cons2 = new double[18];

			sphr = 0;

			double e2 = sph[1];
			if (dconst != null)
			{
				// Cached layout from constants: [0] is the factor applied to longitude and
				// isometric latitude, [1] the offset added to it, [2] the center longitude,
				// [3]/[4] the sine and cosine of sphr, [8] half of sphr, [9] the forward scale,
				// and [11] on the conformal-latitude series.
				fo = dconst[0];
				fh = dconst[1];
				fc = dconst[2];
				sinphr = dconst[3];
				cosphr = dconst[4];
				fj = dconst[8];
				// dconst[8] holds half the angle, so doubling it rebuilds sphr for the pole
				// branch's zero test.
				sphr = 2.0 * fj;
				tau = dconst[9];
				chic_cons = new double[dconst.Length - 11];
				System.Array.Copy(dconst, 11, chic_cons, 0, dconst.Length - 11);
			}
			else
			{
				fa12 = sph[0];
				k0 = parm[5];
				lat0 = parm[11];
				lon1 = parm[8];
				lat1 = parm[3];
				lon2 = parm[9];
				lat2 = parm[4];

				// Two equal points define no line, and neither do two points on the same pole, so
				// either case projects nothing.
				if (PeMacros.PE_EQ(lon1, lon2) && PeMacros.PE_EQ(lat1, lat2))
				{
					return (0);
				}
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2) && PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2) && PeMacros.PE_EQ(lat1, lat2))
				{
					return (0);
				}

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PeDefs.PE_PI2))
				{
					lat0 = PeMacros.PE_SGN((PeDefs.PE_PI2 - PHI_DELTA), lat0);
				}

				// A point on a pole takes the other point's longitude, since any longitude names
				// the pole.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2))
				{
					lat1 = PeMacros.PE_SGN((PeDefs.PE_PI2 - PHI_DELTA), lat1);
					lon1 = lon2;
				}

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2))
				{
					lat2 = PeMacros.PE_SGN((PeDefs.PE_PI2 - PHI_DELTA), lat2);
					lon2 = lon1;
				}
				coslat0 = Math.Cos(lat0);
				sinlat0 = Math.Sin(lat0);
				// These are the same scalars that constants computes, though there fo is named fn
				// and fn is named fo.
				fo = Math.Sqrt(1.0 + (e2 * coslat0 * coslat0 * coslat0 * coslat0 / (1.0 - e2)));
				fn = fo * fa12 * Math.Sqrt((1.0 - e2)) / (1.0 - e2 * sinlat0 * sinlat0);
				PeMath3.chi_conformal_constants(e2, chic_cons2, 1);
				chic_cons = chic_cons2;

				// fm, fk and fl are log(tan(pi/4 + chi/2)) of the conformal latitude of lat0, lat1
				// and lat2; an exact zero latitude is given 0 without calling the series.
				if (lat0 == 0.0)
				{
					fm = 0.0;
				}
				else
				{
					fm = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat0, chic_cons) / 2.0));
				}

				fom = fo * fm;

				fb = fn / (fa12 * coslat0 / PeMath.w(e2, lat0));
				// Clamping fb to at least 1 keeps sqrt(fb*fb - 1) real, and log(fb + sqrt(fb*fb -
				// 1)) is then acosh(fb), signed by lat0.
				fb = (fb < 1.0) ? 1.0 : fb;
				fh = Math.Log(fb + Math.Sqrt(fb * fb - 1.0)) * PeMacros.PE_SGN(1.0, lat0)

					- fom;

				tau = fn * k0 / fo;

				if (lat1 == 0.0)
				{
					fk = 0.0;
				}
				else
				{
					fk = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat1, chic_cons) / 2.0));
				}

				if (lat2 == 0.0)
				{
					fl = 0.0;
				}
				else
				{
					fl = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat2, chic_cons) / 2.0));
				}

				fg = fo / 2.0;

				// Puts the points on the shorter span; in degrees, lon1 = 170 and lon2 = -170 give
				// fa = 340, so lon2 becomes 190 and the midpoint is 180 rather than 0.
				fa = lon1 - lon2;
				if (Math.Abs(fa) > PeDefs.PE_PI)
				{
					lon2 = lon2 + PeMacros.PE_SGN((2.0 * PeDefs.PE_PI), fa);
				}

				// Center longitude of the line: the midpoint of the two longitudes corrected by
				// the atan term, normalized by PeMath.delta.
				fc = PeMath.delta((lon1 + lon2) / 2.0 - Math.Atan(Math.Tan(fg * (lon1 - lon2)) * Math.Tanh((fg * (fk + fl) + fh)) / Math.Tanh((fg * (fk - fl)))) / fo);
				// On a sphere with the first point on the equator, the angle is the value
				// geodesic_distance returns in dGe, folded into [-pi/2, pi/2]; for example 2.0
				// becomes 2.0 - pi = -1.14.
				if (PeMacros.PE_SPHERE(e2) && lat1 == 0.0)
				{

					lon2 = PeMath.delta(lon2);
					PeDouble sbfaz = new PeDouble();
					PeDouble dGe = new PeDouble(sphr);
					PeDouble retAz = new PeDouble();
					PeLineType.geodesic_distance(fa12, 0.0, lon1, 0.0, lon2, lat2, sbfaz, dGe, retAz);
					sphr = dGe.val;
					if (Math.Abs(sphr) > PeDefs.PE_PI2)
					{
						sphr = (Math.Abs(sphr) - PeDefs.PE_PI) * PeMacros.PE_SGN(1.0, sphr);
					}
				}
				else
				{
					sphr = Math.Atan(Math.Sin(fo * PeMath.delta(lon1 - fc)) / Math.Sinh(fo * fk + fh));
				}

				fj = sphr / 2.0;
				// An exact quarter turn gets cosine 0 instead of the tiny non-zero value Math.Cos
				// returns.
				cosphr = Math.Abs(sphr) == PeDefs.PE_PI2 ? 0.0 : Math.Cos(sphr);
				sinphr = Math.Sin(sphr);
			}
			int no_of_points = 0;
			for (int k = 0; n_in > k; k++)
			{

				// Input is longitude in column 0 and latitude in column 1, and the output
				// overwrites them with x and y.
				lat = coord[k, 1];
				lon = coord[k, 0];
				// At a pole the general formulas would need log(tan(pi/2)), so y is linear in
				// latitude and x depends only on fj and the pole's sign.
				if (PeMacros.PE_EQ(Math.Abs(lat), PeDefs.PE_PI2))
				{
					yv = tau * lat;
					xv = sphr == 0.0 ? 0.0 : tau * Math.Log(Math.Tan((PeDefs.PE_PI4) - fj * PeMacros.PE_SGN(1.0, lat)));
				}
				else
				{
					// In the general case whk is the scaled longitude from the center and whcp is
					// the scaled isometric latitude plus fh; y is an atan2 of the rotated pair,
					// and x is tau times atanh(tmp3), written as half the log ratio.
					whk = fo * PeMath.delta(lon - fc);
					if (lat == 0.0)
					{
						tmp3 = 0.0;
					}
					else
					{
						tmp3 = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat, chic_cons) / (2.0)));
					}

					whcp = fo * tmp3 + fh;
					whsp = Math.Sinh(whcp);
					sinxc = Math.Sin(whk);
					yv

						= tau * Math.Atan2(cosphr * whsp + sinphr * sinxc, Math.Cos(whk));

					tmp3 = (cosphr * sinxc - sinphr * whsp) / Math.Cosh(whcp);
					xv = tau * 0.5 * Math.Log((1.0 + tmp3) / (1.0 - tmp3));
				}

				coord[k, 0] = xv;

				coord[k, 1] = yv;

				// Every point is counted, so the result is n_in.
				no_of_points = no_of_points + 1;
			}

			return no_of_points;
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double fa, fb, fc, fg, fh, fk, fl, fm, fn, fo;

			double fa12, lat0, sinlat0, coslat0, lat1, lat2, lon1, lon2, k0, lat, lon;
			double sphr, sinphr, cosphr, sinxc, sinsphir2;
			double xv, yv;
			double kh, l, m, n;
			double chi0;
			double tau;
			double[] chic_cons = null;
			double[] chic_cons2 = new double[18];
			double e = 2.718281828459045;

			sphr = 0;

			double e2 = sph[1];

			if (dconst != null)
			{
				fo = dconst[0];
				fh = dconst[1];
				fc = dconst[2];
				sinphr = dconst[3];
				cosphr = dconst[4];
				// The inverse scale is read from [10], the reciprocal of forward's [9].
				tau = dconst[10];
				chic_cons = new double[dconst.Length];
				System.Array.Copy(dconst, 11, chic_cons, 0, dconst.Length - 11);
			}
			else
			{
				fa12 = sph[0];
				k0 = parm[5];
				lat0 = parm[11];
				lon1 = parm[8];
				lat1 = parm[3];
				lon2 = parm[9];
				lat2 = parm[4];


				if (PeMacros.PE_EQ(lon1, lon2) && PeMacros.PE_EQ(lat1, lat2))
				{
					return (0);
				}
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2) && PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2) && PeMacros.PE_EQ(lat1, lat2))
				{
					return (0);
				}

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PeDefs.PE_PI2))
				{
					lat0 = PeMacros.PE_SGN((PeDefs.PE_PI2 - PHI_DELTA), lat0);
				}

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2))
				{
					lat1 = PeMacros.PE_SGN((PeDefs.PE_PI2 - PHI_DELTA), lat1);
					lon1 = lon2;
				}

				if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2))
				{
					lat2 = PeMacros.PE_SGN((PeDefs.PE_PI2 - PHI_DELTA), lat2);
					lon2 = lon1;
				}
				coslat0 = Math.Cos(lat0);
				sinlat0 = Math.Sin(lat0);
				fo = Math.Sqrt(1.0 + (e2 * coslat0 * coslat0 * coslat0 * coslat0 / (1.0 - e2)));
				fn = fo * fa12 * Math.Sqrt((1.0 - e2)) / (1.0 - e2 * sinlat0 * sinlat0);
				// The conformal-latitude series is set up with mode 3 here, mode 1 in forward and
				// mode 0 in constants.
				PeMath3.chi_conformal_constants(e2, chic_cons2, 3);
				chic_cons = chic_cons2;
				if (lat0 == 0.0)
				{
					fm = 0.0;
				}
				else
				{
					fm = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat0, chic_cons) / 2.0));
				}

				fb = fn / (fa12 * coslat0 / PeMath.w(e2, lat0));
				fb = (fb < 1.0) ? 1.0 : fb;
				fh = Math.Log(fb + Math.Sqrt(fb * fb - 1.0)) * PeMacros.PE_SGN(1.0, lat0)

										- (fo * fm);

				// This is the reciprocal of forward's tau, so x and y return to scaled units
				// before the trigonometry.
				tau = fo / (fn * k0);

				if (lat1 == 0.0)
				{
					fk = 0.0;
				}
				else
				{
					fk = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat1, chic_cons) / 2.0));
				}

				if (lat2 == 0.0)
				{
					fl = 0.0;
				}
				else
				{
					fl = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat2, chic_cons) / 2.0));
				}

				fg = fo / 2.0;

				fa = lon1 - lon2;
				if (Math.Abs(fa) > PeDefs.PE_PI)
				{
					lon2 = lon2 + PeMacros.PE_SGN((2.0 * PeDefs.PE_PI), fa);
				}

				fc = PeMath.delta((lon1 + lon2) / 2.0 - Math.Atan(Math.Tan(fg * (lon1 - lon2)) * Math.Tanh((fg * (fk + fl) + fh)) / Math.Tanh((fg * (fk - fl)))) / fo);
				if (PeMacros.PE_SPHERE(e2) && lat1 == 0.0)
				{

					lon2 = PeMath.delta(lon2);
					PeDouble sbfaz = new PeDouble();
					PeDouble dGe = new PeDouble(sphr);
					PeDouble retAz = new PeDouble();
					PeLineType.geodesic_distance(fa12, 0.0, lon1, 0.0, lon2, lat2, sbfaz, dGe, retAz);
					sphr = dGe.val;
					if (Math.Abs(sphr) > PeDefs.PE_PI2)
					{
						sphr = (Math.Abs(sphr) - PeDefs.PE_PI) * PeMacros.PE_SGN(1.0, sphr);
					}
				}
				else
				{
					sphr = Math.Atan(Math.Sin(fo * PeMath.delta(lon1 - fc)) / Math.Sinh(fo * fk + fh));
				}
				cosphr = Math.Abs(sphr) == PeDefs.PE_PI2 ? 0.0 : Math.Cos(sphr);
				sinphr = Math.Sin(sphr);
			}
			int no_of_points = 0;
			for (int k = 0; n_in > k; k++)
			{

				xv = coord[k, 0];
				yv = coord[k, 1];
				// l and kh undo the forward scaling of y and x.
				l = yv * tau;
				kh = xv * tau;
				sinxc = Math.Sin(l);
				sinsphir2 = Math.Sinh(kh);
				// Rotates back by the line's angle to get the longitude offset, divides by fo,
				// adds the center longitude and normalizes with PeMath.delta.
				lon = Math.Atan2(sinxc * sinphr + sinsphir2 * cosphr, Math.Cos(l)) / fo;
				lon = PeMath.delta(fc + lon);
				m = (sinxc * cosphr - sinsphir2 * sinphr) / Math.Cosh(kh);
				// At a magnitude of 1 or more, atanh(m) would be infinite or NaN, so the point is
				// placed on the pole with the sign of m.
				if (Math.Abs(m) >= 1)
				{
					if (m < 0.0)
					{
						lat = -1.5707963267948966;
					}
					else
					{
						lat = 1.5707963267948966;
					}
				}
				else
				{
					// n is the isometric latitude, and 2*atan(e^n) - pi/2 inverts log(tan(pi/4 +
					// chi/2)); for example n = 0 gives chi0 = 0. chi_to_phi_wconst then maps chi0
					// back to latitude.
					n = (0.5 * Math.Log((1.0 + m) / (1.0 - m)) - fh) / fo;
					chi0 = 2.0 * Math.Atan(Math.Pow(e, n)) - 1.5707963267948966;
					lat = PeMath3.chi_to_phi_wconst(e2, chi0, chic_cons);
				}
				coord[k, 1] = lat;
				coord[k, 0] = lon;
				no_of_points = no_of_points + 1;
			}
			return no_of_points;
		}

		/// <summary>
		/// Computes the values that forward, inverse and the centered variant read from dvals.
		/// Returns null for the same degenerate point pairs that make them return 0.
		/// </summary>
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			PeConstants c = new PeConstants();
			double fa12, lat0, sinlat0, coslat0, lat1, lat2, lon1, lon2, k0;
			double e2, sphr, sinphr, cosphr, sphir2, sinsphir2, cossphir2;
			// Here e is the pole offset, not Euler's number as in inverse.
			double e = PHI_DELTA;
			double fc, fg, fh, fk, fl, fm, fn, fo, fy, fz, fya, fter, fuer, tau, tmp, lonc, cosxc, sinxc;

			sphr = 0;

			fa12 = sph[0];
			e2 = sph[1];
			k0 = parm[5];
			lat0 = parm[11];
			lon1 = parm[8];
			lat1 = parm[3];
			lon2 = parm[9];
			lat2 = parm[4];

			if (PeMacros.PE_EQ(lon1, lon2) && PeMacros.PE_EQ(lat1, lat2))
			{
				return (null);
			}
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2) && PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2) && PeMacros.PE_EQ(lat1, lat2))
			{
				return (null);
			}

			// ivals records the array sizes, 2 ints and 29 doubles; dvals[11..28], 18 entries,
			// hold the conformal-latitude series.
			int no_of_ivals = 2;
			int no_of_dvals = 29;
			c.ivals = new int[no_of_ivals];
			c.dvals = new double[no_of_dvals];

			c.ivals[0] = (no_of_ivals);
			c.ivals[1] = (no_of_dvals);

			if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), PeDefs.PE_PI2))
			{
				lat0 = PeMacros.PE_SGN((PeDefs.PE_PI2 - e), lat0);
			}

			if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2))
			{
				lat1 = PeMacros.PE_SGN((PeDefs.PE_PI2 - e), lat1);
				lon1 = lon2;
			}

			if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2))
			{
				lat2 = PeMacros.PE_SGN((PeDefs.PE_PI2 - e), lat2);
				lon2 = lon1;
			}
			coslat0 = Math.Cos(lat0);
			sinlat0 = Math.Sin(lat0);
			// In this method fn is the factor forward calls fo, and fo is forward's fn.
			fn = Math.Sqrt(1.0 + (e2 * coslat0 * coslat0 * coslat0 * coslat0 / (1.0 - e2)));
			fo = fn * fa12 * Math.Sqrt((1.0 - e2)) / (1.0 - e2 * sinlat0 * sinlat0);
			double[] tmpa = new double[c.dvals.Length - 11];
			PeMath3.chi_conformal_constants(e2, tmpa, 0);
			// The series goes into dvals from index 11 on, and forward and inverse copy it back
			// out from there.
			System.Array.Copy(tmpa, 0, c.dvals, 11, tmpa.Length);
			if (lat0 == 0.0)
			{
				fm = 0.0;
			}
			else
			{
				fm = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat0, tmpa) / 2.0));
			}
			fy = fn * fm;
			fz = fo / (fa12 * coslat0 / PeMath.w(e2, lat0));
			fz = fz < 1.0 ? 1.0 : fz;
			fh = Math.Log(fz + Math.Sqrt(fz * fz - 1.0)) * PeMacros.PE_SGN(1.0, lat0) - fy;
			// fter scales the forward output, and fuer, its reciprocal, scales the inverse input.
			fter = fo * k0 / fn;
			fuer = 1.0 / fter;
			if (lat1 == 0.0)
			{
				fk = 0.0;
			}
			else
			{
				fk = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat1, tmpa) / 2.0));
			}
			if (lat2 == 0.0)
			{
				fl = 0.0;
			}
			else
			{
				fl = Math.Log(Math.Tan((PeDefs.PE_PI4) + PeMath3.phi_to_chi_wconst(e2, lat2, tmpa) / 2.0));
			}
			fg = fn / 2.0;
			fya = lon1 - lon2;
			if (Math.Abs(fya) > PeDefs.PE_PI)
			{
				lon2 = lon2 + PeMacros.PE_SGN((2 * PeDefs.PE_PI), fya);
			}
			fc = PeMath.delta((lon1 + lon2) / 2.0 - Math.Atan(Math.Tan(fg * (lon1 - lon2)) * Math.Tanh((fg * (fk + fl) + fh)) / Math.Tanh((fg * (fk - fl)))) / fn);
			if (PeMacros.PE_SPHERE(e2) && lat1 == 0.0)
			{
				lon2 = PeMath.delta(lon2);
				PeDouble sbfaz = new PeDouble();
				PeDouble dGe = new PeDouble(sphr);
				PeDouble retAz = new PeDouble();
				PeLineType.geodesic_distance(fa12, 0.0, lon1, 0.0, lon2, lat2, sbfaz, dGe, retAz);
				sphr = dGe.val;
				if (Math.Abs(sphr) > PeDefs.PE_PI2)
				{
					sphr = (Math.Abs(sphr) - PeDefs.PE_PI) * PeMacros.PE_SGN(1.0, sphr);
				}
			}
			else
			{
				sphr = Math.Atan(Math.Sin(fn * PeMath.delta(lon1 - fc)) / Math.Sinh(fn * fk + fh));
			}
			// Half the angle is stored at [8], which forward reads as fj.
			tau = sphr / 2.0;
			cosphr = Math.Abs(sphr) == PeDefs.PE_PI2 ? 0.0 : Math.Cos(sphr);
			sinphr = Math.Sin(sphr);
			// A second angle whose sine and cosine, at [5] and [6], the centered variant uses as
			// its rotation; its cosine is forced to 0 when |sphr| is a quarter turn.
			sphir2 = Math.Asin(fz * sinphr);
			cossphir2 = Math.Abs(sphr) == PeDefs.PE_PI2 ? 0.0 : Math.Cos(sphir2);
			sinsphir2 = Math.Sin(sphir2);
			tmp = Math.Sinh(fy + fh) * Math.Tan(sphr);
			// Clamps tmp into [-1, 1] so Math.Asin gets a valid argument: 1.3 becomes 1 and -1.3
			// becomes -1.
			tmp = Math.Abs(tmp) > 1.0 ? tmp < 0.0 ? -1.0 : 1.0 : tmp;
			lonc = PeMath.delta(fc + Math.Asin(tmp) / fn);
			// sinxc has the same form as forward's y output for longitude lonc at latitude lat0,
			// with fy + fh in place of whcp, and the centered variant subtracts it from its second
			// coordinate. When the cosine is zero it falls back to a linear, scaled longitude
			// difference.
			if (PeMacros.PE_ZERO(cossphir2))
			{
				sinxc = fo * k0 * PeMath.delta(lonc - fc);
			}
			else
			{
				cosxc = fn * PeMath.delta(lonc - fc);
				sinxc = fter * Math.Atan2(cosphr * Math.Sinh(fy + fh) + sinphr * Math.Sin(cosxc), Math.Cos(cosxc));
			}
			c.dvals[0] = fn;
			c.dvals[1] = fh;
			c.dvals[2] = fc;
			c.dvals[3] = sinphr;
			c.dvals[4] = cosphr;
			c.dvals[5] = sinsphir2;
			c.dvals[6] = cossphir2;
			c.dvals[7] = sinxc;
			c.dvals[8] = tau;
			c.dvals[9] = fter;
			c.dvals[10] = fuer;

			return c;

		}

	}

}
