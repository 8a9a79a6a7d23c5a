/*
 * Runs Eckert IV on a sphere derived from the ellipsoid in sph. A sphere input goes straight to
 * PePrjEckertIV. For an ellipsoid, the integer code in parm[12] picks a radius, and PePrjEckertIV
 * receives a two-element spheroid of that radius. Code 3 also converts every latitude in place:
 * before the forward call, or after the inverse call, using 18 coefficients that constants stores
 * in dconst. For other codes constants returns null arrays, so PePrjEckertIV builds its own
 * constants.
 */
using System;
namespace ESRI.ArcGIS.PE
{	
	internal class PePrjEckertIVAuxiliarySphere {
		internal static Int32 forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double a, e, Rparm;
			double[] wparm = null;
			int definition;
			bool trans_flag = false;
			int i;
			int nn;
			double[] tempfake = new double[2];

			a = sph[0];
			e = sph[1];

			if(PeMacros.PE_SPHERE(e))
				nn = PePrjEckertIV.forward(sph, parm, n_in, coord, iconst, dconst);
			else {
				// Adding 0.001 before truncating keeps a stored value such as 2.9999999 from
				// becoming code 2.
				definition = (int)(parm[12] + 0.001);

				if(dconst == null) {
					cons = constants(sph, parm);
					if(cons == null)
						return (0);
					dconst=cons.getDvals();
					iconst=cons.getIvals();
				}
				wparm = dconst;

				// Radius choices with a = 1: code 0 gives 1, code 1 gives sqrt(1 - sph[1]), and
				// codes 2 and 3 use PeMath.auth_r. Any other code falls back to a.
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
				// The zero second element makes the wrapped projection take the same sphere test
				// as here, so it works on radius Rparm.
				tempfake[1] = 0.0;

				nn = PePrjEckertIV.forward(tempfake, parm, n_in, coord, iconst, dconst);

				// If the wrapped call projects no points, the latitudes converted above are turned
				// back, so coord returns as it came in.
				if(nn == 0)
					if(trans_flag)
						for(i=0;i < n_in; i++)
							coord[i, 1] = PeMath3.beta_to_phi_wconst(e, coord[i, 1], wparm);
			}

			return(nn);
		}

		internal static Int32 inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double a, e, Rparm;
			double[] wparm = null;
			int definition;
			bool trans_flag = false;
			int i;
			int nn;
			double[] tempfake = new double[2];

			a=sph[0];
			e=sph[1];

			if(PeMacros.PE_SPHERE(e))
				nn = PePrjEckertIV.inverse(sph,parm,n_in,coord,iconst,dconst);
			else {
				definition = (int)(parm[12]+0.001);
				if(dconst == null) {
					cons = constants(sph, parm);
					if(cons == null)
						return (0);
					dconst=cons.getDvals();
					iconst=cons.getIvals();
				}
				wparm = dconst;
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
					trans_flag=true;
					break;
				default:
					Rparm=a;
					break;
				}
				tempfake[0] = Rparm;
				tempfake[1] = 0.0;
				nn=PePrjEckertIV.inverse(tempfake,parm,n_in,coord,iconst,dconst);

				// Output latitudes are converted back only when the wrapped inverse reports
				// converted points.
				if(nn != 0)
					if(trans_flag)
						for(i=0; i < n_in; i++) {
							coord[i,1] = PeMath3.beta_to_phi_wconst(e, coord[i,1], wparm);
						}
			}
			return(nn);
		}

		internal static PeConstants constants(double[] sph, double[] parm) {
			PeConstants cons = null;
			int[] iv = null;
			double[] dv = null;
			double e;
			double[] wparam = null;
			int nn=0, mm=0;
			int ilat0;

			e = sph[1];
			ilat0=(int)(parm[12] + 0.001);
			if(PeMacros.PE_SPHERE(e))
				mm = 0;
			else
				switch (ilat0) {
				case 3:
					mm=18;
					break;
				default:
					mm=0;
					break;
				}
			if(mm > 0) {
				nn = 2;
				iv = new int[nn];
				dv = new double[mm];
				if (iv == null || dv == null)
					return null;
				iv[0]=nn;
				iv[1]=mm;

				switch (ilat0) {
				case 3:
					wparam = dv;
					PeMath3.beta_authalic_constants(e, wparam, 0);
					break;
				default:
					break;
				}
			}
			cons = new PeConstants();
			cons.ivals=iv;
			cons.dvals=dv;
			return cons;
		}
		internal static PeProjListEntry vector =
			new PeProjListEntry(43112, "ESRI", "10.1.0", "Eckert_IV_Auxiliary_Sphere",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));
	}
}
