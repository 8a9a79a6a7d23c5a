/*
 * Converts the point rows of coord in place between longitude/latitude and x/y for a cylindrical
 * equal-area projection, with parm[3] as the standard parallel. forward and inverse read the
 * dconst layout that constants builds, or build it themselves when the caller passes none. On a
 * sphere dconst holds two scale factors. On an ellipsoid those two factors are followed by 18
 * coefficients used to convert latitudes. A standard parallel of ±pi/2 turns every point into NaN
 * and returns a count of 0.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PePrjCylindricalEqualArea {
		internal static Int32 forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double e, lon, lon0, lat;
			double k1 = 0.0, k2 = 0.0;
			double alfad = 0.0, rsind = 0.0;
			double[] dfi = new double[18];
			double x = 0,y = 0;
			double phi;
            int nn;
			e = sph[1];
			lon0 = parm[2];
			double parm3 = parm[3];
			// A polar standard parallel makes cos(parm[3]) zero, which constants would divide by.
			// Every point is set to NaN instead.
			if(PeMacros.PE_EQ(PeMacros.PE_ABS(parm3), Math.PI / 2.0)) {
				for(nn = 0; nn < n_in; nn++) {
					x = y = double.NaN;
					coord[nn,0]=x;
					coord[nn,1]=y;
				}
				return 0;
			}
			if(dconst == null) {
				cons = constants(sph, parm);
				if(cons == null)
					return 0;
				dconst = cons.getDvals();
				iconst = cons.getIvals();
			}
			if(PeMacros.PE_SPHERE(e)) {
				k1 = dconst[0];
				k2 = dconst[1];
			} else {
				alfad = dconst[0];
				rsind = dconst[1];
				Array.Copy(dconst, 2, dfi, 0, 18);
			}

			int n = 0;
			for(nn=0; nn < n_in; nn++) {
				lon=PeMath.delta(coord[nn,0]-lon0);
				lat=coord[nn,1];

				if(PeMacros.PE_SPHERE(e)) {
					// Example on a sphere with a = 1 and parm[3] = 0: k1 = k2 = 1, so a point at
					// 30° north gives y = sin(30°) = 0.5.
					x = k1*lon;
					y = k2*Math.Sin(lat);
				} else {
					// On an ellipsoid, latitude is first converted with the dfi coefficients, then
					// its sine is scaled by rsind. Longitude is scaled by alfad.
					phi = PeMath3.phi_to_beta_wconst(e, lat, dfi);
					x = alfad*lon;
					y = rsind*Math.Sin(phi);
				}

				coord[nn,0]=x;
				coord[nn,1]=y;
				n++;
			}
			return(n);
		}

		internal static Int32 inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double e, lon, lon0, lat;
			double k1 = 0.0, k2 = 0.0;
			double alfad = 0.0, rsind = 0.0;
			double[] dfi= new double[18];
			double x, y;
			double phi;
            int nn;
			e = sph[1];
			lon0 = parm[2];
			double parm3 = parm[3];
			if(PeMacros.PE_EQ(PeMacros.PE_ABS(parm3), Math.PI / 2.0)) {
				for(nn = 0; nn < n_in; nn++) {
					lon = lat = double.NaN;
					coord[nn,0]=lon;
					coord[nn,1]=lat;
				}
				return 0;
			}
			if(dconst == null) {
				cons = constants(sph, parm);
				if(cons == null)
					return 0;
				dconst = cons.getDvals();
				iconst = cons.getIvals();
			}
			if(PeMacros.PE_SPHERE(e)) {
				k1 = dconst[0];
				k2 = dconst[1];
			} else {
				alfad = dconst[0];
				rsind = dconst[1];
				Array.Copy(dconst, 2, dfi, 0, 18);
			}
			int n = 0;
			for(nn=0; nn < n_in; nn++) {
				x=coord[nn,0];
				y=coord[nn,1];
				if(PeMacros.PE_SPHERE(e)) {
					lon = x / k1;
					phi = y / k2;
					// A y just past the top or bottom edge gives |phi| > 1, and Math.Asin would
					// return NaN for that. phi is clamped to ±1, and ±1 then maps straight to
					// ±pi/2.
					phi = PeMacros.PE_ABS(phi) <= 1.0 ? phi : (phi > 0.0 ? 1 : -1);
					lat = PeMacros.PE_ZERO(phi) ? 0.0 : (PeMacros.PE_EQ(1.0, PeMacros.PE_ABS(phi)) ?
						PeMacros.PE_SGN(Math.PI / 2.0, phi) : Math.Asin(phi));
				} else {
					lon = x / alfad;
					phi = y / rsind;
					phi = PeMacros.PE_ABS(phi) <= 1.0 ? phi : (phi > 0.0 ? 1 : -1);
					lat = PeMacros.PE_ZERO(phi) ? 0.0 : (PeMacros.PE_EQ(1.0, PeMacros.PE_ABS(phi)) ? PeMacros.PE_SGN(Math.PI / 2.0,
						phi) : PeMath3.beta_to_phi_wconst(e, Math.Asin(phi), dfi));
				}
				coord[nn,0]=PeMath.delta(lon+lon0);
				coord[nn,1]=lat;
				n++;
			}
			return(n);
		}

		/// <summary>
		/// Returns null for a polar standard parallel. Otherwise ivals records the two array
		/// lengths (2, then 2 or 20), and dvals begins with the x and y scale factors.
		/// </summary>
		internal static PeConstants constants(double[] sph, double[] parm) {
			PeConstants cons = new PeConstants();
			double[] dfi = null;
			double a = sph[0];
			double e = sph[1];
			double phi = parm[3];
			if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi), Math.PI / 2.0)) {
				cons.ivals = null;
				cons.dvals = null;
				return null;
			}
			double k1, k2, w, pi1, qd;
			int nn = 2;
			int mm = PeMacros.PE_SPHERE(e) ? 2 : 20;
			cons.ivals = new int[nn];
			cons.dvals = new double[mm];
			cons.ivals[0] = nn;
			cons.ivals[1] = mm;
			double cosphi = Math.Cos(phi);
			if(PeMacros.PE_SPHERE(e)) {
				k1 = a * cosphi;
				k2 = a / cosphi;
				cons.dvals[0] = k1;
				cons.dvals[1] = k2;
			} else {
				dfi = new double[18];
				w = PeMath.w(e, phi);
				qd = PeMath.auth_r(a, e);
				pi1 = cosphi / w;
				k1 = a * pi1;
				// k1 * k2 = qd², so the product of the two scales stays fixed by the PeMath.auth_r
				// radius for any standard parallel; on a sphere it is a².
				k2 = qd * ( qd / a ) / pi1;
				PeMath3.beta_authalic_constants(e, dfi, 0);
				Array.Copy(dfi, 0, cons.dvals, 2, 18);
				cons.dvals[0] = k1;
				cons.dvals[1] = k2;
			}
			return cons;
		}
		internal static PeProjListEntry vector =
			new PeProjListEntry(43034, "ESRI", "10.1.0", "Cylindrical_Equal_Area",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));
	}
}
