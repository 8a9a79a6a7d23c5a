/*
 * Runs the orthographic projection on a sphere derived from the ellipsoid in sph. A sphere input
 * goes straight to PePrjOrthographic. For an ellipsoid, the code in parm[12] picks the radius
 * handed down as a two-element spheroid, and code 3 also converts latitudes with 18 coefficients.
 * The dconst layout is: cosine and sine of the center latitude parm[11] (converted for code 3) in
 * dv[0] and dv[1], then the coefficients from dv[2]. Point latitudes are converted before the
 * forward call and after the inverse call.
 */
using System;
namespace ESRI.ArcGIS.PE
{	
	internal class PePrjOrthographicAuxiliarySphere {
		internal static Int32 forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double a, e, Rparm;
			double[] wparm = null;
			int definition;
			bool trans_flag = false;
			int i;
			int n;
			double[] tempfake = new double[2];

			a = sph[0];
			e = sph[1];

			if(PeMacros.PE_SPHERE(e))
				n = PePrjOrthographic.forward(sph, parm, n_in, coord, iconst, dconst);
			else {
				definition = (int)(parm[12] + 0.001);

				if(dconst == null) {
					cons = constants(sph, parm);
					if(cons == null)
						return (0);
					dconst = cons.getDvals();
					iconst = cons.getIvals();
				}
				// The coefficients follow the two trig values, so wparm copies from dconst[2]. For
				// codes 0-2 it is empty.
				wparm = new double[dconst.Length - 2];
				Array.Copy(dconst, 2, wparm, 0, wparm.Length);

				switch(definition) {
				case 0:
					Rparm=a;
					break;
				case 1:
					Rparm=a*Math.Sqrt(1.0-e);
					break;
				case 2:
					Rparm = PeMath.auth_r(a, e);
					break;
				case 3:
					Rparm=PeMath.auth_r(a, e);
					// parm[11] is rewritten in the caller's array so PePrjOrthographic sees a
					// center latitude on the same converted scale as the points.
					parm[11] = PeMath3.phi_to_beta_wconst(e, parm[11], wparm);
					trans_flag=true;
					break;
				default:
					Rparm=a;
					break;
				}

				if(trans_flag)
					for(i=0; i < n_in; i++)
						coord[i, 1] = PeMath3.phi_to_beta_wconst(e, coord[i, 1], wparm);

				tempfake[0] = Rparm;
				tempfake[1] = 0.0;

				n = PePrjOrthographic.forward(tempfake, parm, n_in, coord, iconst, dconst);

				// A forward call that projects nothing gets its converted latitudes turned back.
				if(n == 0)
					if(trans_flag)
						for(i=0;i < n_in; i++)
							coord[i, 1] = PeMath3.beta_to_phi_wconst(e, coord[i, 1], wparm);
			}

			return(n);
		}

		internal static Int32 inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double a, e, Rparm;
			double[] wparm = null;
			int definition;
			bool trans_flag = false;
			int i;
			int n;
			double[] tempfake = new double[2];

			a=sph[0];
			e=sph[1];

			if(PeMacros.PE_SPHERE(e))
				n = PePrjOrthographic.inverse(sph,parm,n_in,coord,iconst,dconst);
			else {
				definition = (int)(parm[12]+0.001);
				if(dconst == null) {
					cons = constants(sph, parm);
					if(cons == null)
						return(0);
					dconst=cons.getDvals();
					iconst=cons.getIvals();
				}
				wparm = new double[dconst.Length - 2];
				Array.Copy(dconst, 2, wparm, 0, wparm.Length);
				switch(definition) {
				case 0:
					Rparm=a;
					break;
				case 1:
					Rparm=a*Math.Sqrt(1.0-e);
					break;
				case 2:
					Rparm = PeMath.auth_r(a, e);
					break;
				case 3:
					Rparm=PeMath.auth_r(a, e);
					parm[11] = PeMath3.phi_to_beta_wconst(e, parm[11], wparm);
					trans_flag=true;
					break;
				default:
					Rparm=a;
					break;
				}
				tempfake[0] = Rparm;
				tempfake[1] = 0.0;
				n=PePrjOrthographic.inverse(tempfake,parm,n_in,coord,iconst,dconst);

				// Latitudes are converted back only when the wrapped inverse returns points.
				if(n != 0)
					if(trans_flag)
						for(i=0; i < n_in; i++)
							coord[i,1] = PeMath3.beta_to_phi_wconst(e, coord[i,1], wparm);
			}
			return(n);
		}

		internal static PeConstants constants(double[] sph, double[] parm) {
			int[] iv = null;
			double[] dv = null;
			double e, lat0, beta0;
			double[] wparam = null;
			int nn, mm;
			int ilat0;

			e = sph[1];
			lat0 = parm[11];
			ilat0 = (int)(parm[12] + 0.001);

			// mm is 2 except for an ellipsoid with code 3, which needs 18 more slots for
			// coefficients, giving 20.
			if(PeMacros.PE_SPHERE(e))
				mm = 2;
			else
				switch (ilat0) {
				case 0:
				case 1:
				case 2:
					mm = 2;
					break;
				case 3:
					mm = 20;
					break;
				default:
					mm = 2;
					break;
				}
			nn = 2;
			iv = new int[nn];
			dv = new double[mm];
			if( iv == null || dv == null)
				return(null);
			iv[0]=nn;
			iv[1]=mm;

			if(PeMacros.PE_SPHERE(e)) {
				// With parm[11] = 0, dv[0] = 1 and dv[1] = 0.
				dv[0]=Math.Cos(lat0);
				dv[1]=Math.Sin(lat0);
			} else {
				switch(ilat0) {
				case 0:
				case 1:
				case 2:
					dv[0]=Math.Cos(lat0);
					dv[1]=Math.Sin(lat0);
					break;
				case 3:
					wparam = new double[dv.Length - 2];
					PeMath3.beta_authalic_constants(e, wparam, 0);
					// beta0 needs the coefficients, so beta_authalic_constants fills wparam before
					// the conversion and the copy into dv.
					beta0 = PeMath3.phi_to_beta_wconst(e, lat0, wparam);
					Array.Copy(wparam, 0, dv, 2, wparam.Length);
					dv[0]=Math.Cos(beta0);
					dv[1]=Math.Sin(beta0);
					break;
				default:
					dv[0]=Math.Cos(lat0);
					dv[1]=Math.Sin(lat0);
					break;
				}
			}
			return(new PeConstants() { ivals = iv, dvals = dv });
		}
		internal static PeProjListEntry vector =
			new PeProjListEntry(43141, "ESRI", "10.1.0", "Orthographic_Auxiliary_Sphere",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));
	}
}
