/*
 * Implements an oblique conic conformal projection as three functions: forward, inverse and the
 * setup function constants. constants packs one double array with the plane rotation, the
 * oblique-pole offset, the cone exponent and cone scale. For an ellipsoid it also adds
 * Gaussian-sphere factors and conformal-latitude series. forward and inverse take that array, or
 * build it when it is null, then transform coord in place point by point. forward maps geographic,
 * then oblique sphere, then cone, then scaled and rotated plane; inverse walks back. Both return
 * the count converted, and points past the longitude limit become NaN and are not counted.
 */
using System;


namespace ESRI.ArcGIS.PE {
	internal class PePrjKrovak {
		private const double FourthPi = 0.7853981633974483;
		private const double HalfPi = 1.5707963267948966;
		private const double NearHalfPi = 1.570796326794891;
		private const double Epsilon = 1e-12;

		/// <summary>
		/// Pairs projection id 43039 and its name with the forward, inverse and constants
		/// delegates.
		/// </summary>
		internal static PeProjListEntry vector = new PeProjListEntry( 43039,
					"ESRI",
					"10.1.0",
					"Krovak",
					new PeProjectionFunction( forward ),
					new PeProjectionFunction( inverse ),
					new PePCSConstFunction( constants ) );

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants pc=null;
			double es, degree, ALBERS_r, proj_h, proj_s, proj_r, proj_t, x, y;
			double proj_alpha = 0, proj_k = 0, lam_limit = 0;
			double t, ss, cs, st, cc, shh, chh, dlt,
				PE_cosha, PE_sinha, PE_m, PE_n, latitude, longitude, a, b;
			double[] asp = null;

			es = sph[1];
			degree = parm[10];

			ALBERS_r = parm[3];

			proj_h = parm[12];
			proj_s = parm[13];

			// A zero parm[3] makes the cone exponent sin(0) zero, which constants divides by, so
			// nothing is converted and 0 is returned.
			if (PeMacros.PE_ZERO(ALBERS_r))
				return(0);

			if (dconst == null) {
				pc = constants(sph, parm);
				if (pc == null)
					return(0);
				dconst = pc.getDvals();
				iconst = pc.getIvals();
			}

			// Layout shared with constants: 0-1 cos/sin of rotation, 2-3 cos/sin of the pole
			// offset, 4 cone exponent, 5 cone scale; ellipsoids add 6 alpha, 7 k, 8 longitude
			// limit, and 9 onward 18 series constants.
			PE_cosha  = dconst[0];
			PE_sinha  = dconst[1];
			a   = dconst[2];
			b   = dconst[3];
			proj_r   = dconst[4];
			proj_t   = dconst[5];

			if (!PeMacros.PE_SPHERE( es )) {
				proj_alpha = dconst[6];
				proj_k    = dconst[7];
				lam_limit = dconst[8];

				asp = new double[dconst.Length - 9];
				Array.Copy( dconst, 9, asp, 0, dconst.Length - 9 );
			}

			int i;
			int k = 0;
			for (i = 0; i < n_in; i++) {
				latitude = coord[i, 1];
				longitude = PeMath.delta(coord[i,0] - degree);

				// On a sphere the point goes straight onto the oblique sphere: t is its longitude
				// about the oblique pole, ss its latitude.
				if (PeMacros.PE_SPHERE( es )) {
					chh = Math.Cos(latitude) * Math.Sin(longitude);
					shh = a * Math.Cos(latitude)*Math.Cos(longitude) - b * Math.Sin(latitude);
					t = Math.Atan2(chh, shh);
					ss = Math.Asin(a * Math.Sin(latitude) + b * Math.Cos(latitude) * Math.Cos(longitude));
				} else {
					// Beyond pi/alpha the scaled longitude would pass a full turn, so the point
					// becomes NaN and is not counted.
					if (PeMacros.PE_ABS(longitude) > lam_limit + Epsilon) {
						coord[i, 0] = double.NaN;
						coord[i, 1] = double.NaN;
						continue;
					}

					// Conformal latitude chi becomes Gaussian latitude via
					// k*tan(pi/4+chi/2)^alpha, and longitude is scaled by alpha.
					PE_m = PeMath3.phi_to_chi_wconst(es, latitude, asp);
					PE_n = Math.Tan(FourthPi + PE_m / 2.0);
					dlt = proj_alpha * longitude;
					cs = 2.0 * (Math.Atan(proj_k * Math.Pow(PE_n, proj_alpha)) - FourthPi);
					chh = Math.Cos(cs) * Math.Sin(dlt);
					shh = a * Math.Cos(cs) * Math.Cos(dlt) - b * Math.Sin(cs);
					t = Math.Atan2(chh, shh);
					ss = Math.Asin(a * Math.Sin(cs) + b * Math.Cos(cs) * Math.Cos(dlt));
				}
	            
				st = proj_r * t;
				if (PeMacros.PE_ABS(ss) > HalfPi)
					ss = PeMacros.PE_SGN(HalfPi, ss);
				// At an oblique pole the radius is zero or infinite: on the side opposite the
				// exponent's sign, ss is pulled to NearHalfPi to keep tan finite; otherwise it is
				// the apex, e.g. r > 0 and ss = +pi/2 gives tan(0)^r = 0.
				if (PeMacros.PE_EQ(PeMacros.PE_ABS(ss), HalfPi)) {
					if (PeMacros.PE_SGN(1.0, proj_r) != PeMacros.PE_SGN(1.0, ss)) {
						ss = PeMacros.PE_SGN(NearHalfPi, ss);
						cs = Math.Tan(FourthPi - ss/2.0);
						cc = proj_t*Math.Pow(cs, proj_r);
					} else {
						cc = 0;
					}
				} else {
					cs = Math.Tan(FourthPi - ss/2.0);
					cc = proj_t*Math.Pow(cs, proj_r);
				}

			    x = cc*Math.Sin(st);
				y = -cc*Math.Cos(st);
				// Swaps axes to x = cc*cos(st), y = -cc*sin(st), scales each axis, then rotates
				// counterclockwise by the rotation angle.
				chh = x; x = -y; y = -chh;
				x *= proj_h;
				y *= proj_s;
				PE_m = PE_cosha * x + (-1 * PE_sinha * y);
				PE_n = PE_sinha * x + PE_cosha * y;
				coord[i, 0] = PE_m;
				coord[i, 1] = PE_n;
				k++;
			}
			return(k);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants pc=null;
			double es, degree, rotation, proj_h, proj_s, proj_r, proj_t, x, y;
			double proj_alpha = 0, proj_k = 0, lam_limit = 0;
			double v, dlt, cs, shh, chh, st, ss, cc, m, n,
				PE_cosha, PE_sinha, latitude, longitude, a, b, t;
			double[] asp = null;

			es = sph[1];
			degree = parm[10];

			proj_h = parm[12];
			proj_s = parm[13];

			rotation = PeMath.delta(parm[14]);

			if (dconst == null) {
				pc = constants(sph, parm);
				if (pc == null)
					return(0);
				dconst = pc.getDvals();
				iconst = pc.getIvals();
			}

			PE_cosha  = dconst[0];
			PE_sinha  = dconst[1];
			a   = dconst[2];
			b   = dconst[3];
			proj_r   = dconst[4];
			proj_t   = dconst[5];

			if (!PeMacros.PE_SPHERE( es )) {
				proj_alpha = dconst[6];
				proj_k    = dconst[7];
				lam_limit = dconst[8];

				asp = new double[dconst.Length - 9];
				Array.Copy( dconst, 9, asp, 0, dconst.Length - 9 );
			}

			int i;
			int k = 0;
			for (i = 0; i < n_in; i++) {
				x = coord[i, 0];
				y = coord[i, 1];

				// The transposed matrix undoes the forward rotation; with zero rotation it would
				// change nothing.
				if (!PeMacros.PE_ZERO(rotation)) {
					m = PE_cosha * x + (PE_sinha * y);
					n = -1 * PE_sinha * x + PE_cosha * y;
					x = m;
					y = n;
				}

				x /= proj_h;
				y /= proj_s;

				// Undoing the swap restores x = cc*sin(st), y = -cc*cos(st). The radius takes the
				// exponent's sign, as proj_t does, so cc/proj_t stays positive for Pow.
				t  = x; x = -y; y = -t;
				st = (proj_r > 0.0) ? Math.Atan2(x, -y) : Math.Atan2(-x, y);
				cc = PeMath2.zabs(x, y);
				cc = PeMacros.PE_SGN(cc, proj_r);
				cs = Math.Pow(cc / proj_t, 1.0 / proj_r);
				dlt = st / proj_r;
				ss = 2.0 * (FourthPi - Math.Atan(cs));
				shh = Math.Cos(ss) * Math.Sin(dlt);
				chh = a * Math.Cos(ss) * Math.Cos(dlt) + b * Math.Sin(ss);
	            
				if (PeMacros.PE_SPHERE( es )) {
					longitude = Math.Atan2(shh, chh);
					latitude = Math.Asin(a*Math.Sin(ss) - b*Math.Cos(ss) * Math.Cos(dlt));
				} else {
					m = Math.Atan2(shh, chh);
					n = Math.Asin(a*Math.Sin(ss) - b*Math.Cos(ss) * Math.Cos(dlt));
					longitude = m / proj_alpha;

					if (PeMacros.PE_ABS(longitude) > lam_limit + Epsilon) {
						coord[i,0] = double.NaN;
						coord[i,1] = double.NaN;
						continue;
					}

					// Inverts cs = 2(atan(k*N^alpha) - pi/4) to get conformal latitude, which the
					// series turns into geodetic latitude.
					v = Math.Pow( Math.Tan(FourthPi + n / 2) / proj_k, 1 / proj_alpha );
					cs = 2 * ( Math.Atan( v ) - FourthPi);
					latitude = PeMath3.chi_to_phi_wconst(es, cs, asp);
				}

				coord[i, 1] = latitude;
				coord[i,0] = PeMath.delta(longitude + degree);
				k++;
			}

			return(k);
		}

		internal static PeConstants constants(double[] sph, double[] parm) {
			PeConstants pc = new PeConstants();
			double radius, es, lat, proj_h, proj_s, dlam, rot;
			double pe_cosha, pe_sinha, pe_ngam, pe_m, pe_n, pe_mtantha, pe_rho0, PE_s, pe_ll;
			double f = 0, pe_roh = 0;

			radius = sph[0];
			es = sph[1];
			proj_s = parm[11];
			lat    = parm[3];
			dlam   = PeMath.delta(parm[7]);
			proj_h = parm[5];
			rot    = PeMath.delta(parm[14]);

			double[] asp;
			pc.ivals = new int[ 2 ];
			// A sphere needs 6 values, an ellipsoid 27; ivals holds its own length 2 and the dvals
			// length.
			pc.dvals = new double[ ( PeMacros.PE_SPHERE( es ) ) ? 6 : 27 ];
			pc.ivals[0] = 2;
			pc.ivals[1] = pc.dvals.Length;

			pe_cosha  = Math.Cos(rot);
			pe_sinha  = Math.Sin(rot);
			pe_mtantha = Math.Sin(lat);
			// The cone exponent is sin of the parm[3] latitude; when it is negative the pole
			// offset is negated.
			dlam = (pe_mtantha < 0.0) ? dlam * -1.0 : dlam;
			pe_m = Math.Cos(dlam);
			pe_n =  Math.Sin(dlam);

			pe_ngam = Math.Cos(lat);
			pe_ll = Math.Tan(FourthPi - lat / 2);
			// rho0 puts oblique latitude lat at radius R*h*cos(lat)/sin(lat); lat = 30 degrees
			// gives R*h*1.732.
			pe_rho0 = pe_ngam / (pe_mtantha * Math.Pow(pe_ll, pe_mtantha));

			if (PeMacros.PE_SPHERE( es )) {
				PE_s = radius * proj_h * pe_rho0;
			} else {
				double cos_lat = Math.Cos(proj_s);
				double sin_lat = Math.Sin(proj_s);
				// Geometric mean of meridian and prime-vertical radii at latitude parm[11], used
				// as the Gaussian sphere radius.
				double r = radius * Math.Sqrt(1 - es) / (1 - es * sin_lat * sin_lat);

				f = Math.Sqrt(1 + ((es / (1 - es)) * (cos_lat * cos_lat * cos_lat * cos_lat)));
				double chip = PeMath.phi_to_chi(es, proj_s);
				asp = new double[ pc.dvals.Length - 9 ];
				// The series constants land in dvals from index 9 and are used at once for the
				// center's conformal latitude.
				PeMath3.chi_conformal_constants( es, asp, 0 );
				Array.Copy( asp, 0, pc.dvals, 9, asp.Length );
				chip = PeMath3.phi_to_chi_wconst(es, proj_s, asp);
				double chi = Math.Tan(FourthPi + chip / 2);
				// q is the sphere latitude of the center, and pe_roh is the k that makes the
				// Gaussian latitude there equal q.
				double q  = Math.Asin(sin_lat / f);

				PE_s = r * proj_h * pe_rho0;
				pe_roh= Math.Tan(FourthPi + q/2) / Math.Pow(chi, f);
				pe_ll = Math.PI/f;
			}

			pc.dvals[0] = pe_cosha;
			pc.dvals[1] = pe_sinha;
			pc.dvals[2] = pe_m;
			pc.dvals[3] = pe_n;
			pc.dvals[4] = pe_mtantha;
			pc.dvals[5] = PE_s;

			if (!PeMacros.PE_SPHERE( es )) {
				pc.dvals[6] = f;
				pc.dvals[7] = pe_roh;
				pc.dvals[8] = pe_ll;
			}

			return(pc);
		}
	}
}
