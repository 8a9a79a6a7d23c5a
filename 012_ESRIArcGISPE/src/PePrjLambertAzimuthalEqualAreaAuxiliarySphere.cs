/*
 * Runs the Lambert azimuthal equal-area projection on a sphere derived from the ellipsoid in sph.
 * A sphere goes straight to PePrjLambertAzimuthalEqualArea. For an ellipsoid, the code in parm[12]
 * picks the radius handed down as a two-element spheroid. Code 3 also converts point latitudes,
 * and the center parm[6], with 18 coefficients. The dconst layout is: dv[0] twice the radius,
 * dv[1] and dv[2] the cosine and sine of the center, and dv[3..20] the coefficients for code 3.
 * Converted latitudes are restored if the forward call projects nothing.
 */
using System;
namespace ESRI.ArcGIS.PE
{	
	internal class PePrjLambertAzimuthalEqualAreaAuxiliarySphere {
		internal static Int32 forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double a, e, Rparm;
			double[] wparm = null;
			int definition, nn;
			bool trans_flag = false;
			int i;
			double[] tempfake = new double[2];

			a = sph[0];
			e = sph[1];

			if(PeMacros.PE_SPHERE(e))
				 nn = PePrjLambertAzimuthalEqualArea.forward(sph, parm, n_in, coord, iconst, dconst);
			else {
				definition = (int)(parm[12] + 0.001);

				if(dconst == null) {
					cons = constants(sph, parm);
					if(cons == null)
						return 0;
					dconst = cons.getDvals();
					iconst = cons.getIvals();
				}
				// The coefficients start at dconst[3]. For codes 0-2 dconst has only three
				// entries, so wparm is empty and never read.
				wparm = new double[dconst.Length - 3];
				Array.Copy(dconst, 3, wparm, 0, wparm.Length);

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
					// Code 3 overwrites parm[6] in the caller's array. The wrapped projection
					// reads its center from parm, and the center must be on the same converted
					// latitude scale as the points.
					parm[6] = PeMath3.phi_to_beta_wconst(e, parm[6], wparm);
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

				nn = PePrjLambertAzimuthalEqualArea.forward(tempfake, parm, n_in, coord, iconst, dconst);

				// With no point projected, the converted latitudes are turned back.
				if(nn == 0)
					if(trans_flag)
						for(i=0;i < n_in; i++)
							coord[i, 1] = PeMath3.beta_to_phi_wconst(e, coord[i, 1], wparm);
			}

			return nn;
		}

		internal static Int32 inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
			PeConstants cons = null;
			double a, e, Rparm;
			double[] wparm = null;
			int definition, nn;
			bool trans_flag = false;
			int i;
			double[] tempfake = new double[2];

			a = sph[0];
			e = sph[1];

			if(PeMacros.PE_SPHERE(e))
				 nn = PePrjLambertAzimuthalEqualArea.inverse(sph,parm,n_in,coord,iconst,dconst);
			else {
				definition = (int)(parm[12]+0.001);
				if(dconst == null) {
					cons = constants(sph, parm);
					if(cons == null)
						return (0);
					dconst=cons.getDvals();
					iconst=cons.getIvals();
				}
				wparm = new double[dconst.Length - 3];
				Array.Copy(dconst, 3, wparm, 0, wparm.Length);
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
					parm[6] = PeMath3.phi_to_beta_wconst(e, parm[6], wparm);
					trans_flag=true;
					break;
				default:
					Rparm=a;
					break;
				}
				tempfake[0] = Rparm;
				tempfake[1] = 0.0;
				nn=PePrjLambertAzimuthalEqualArea.inverse(tempfake,parm,n_in,coord,iconst,dconst);

				if(nn != 0)
					if(trans_flag)
						for(i=0; i < n_in; i++)
							coord[i, 1] = PeMath3.beta_to_phi_wconst(e, coord[i,1], wparm);
			}
			return nn;
		}

		/// <summary>
		/// dv has 3 slots for a sphere or for codes other than 3, and 21 for code 3; iv records
		/// both array lengths.
		/// </summary>
		internal static PeConstants constants(double[] sph, double[] parm) {
			int[] iv = null;
			double[] dv = null;
			double a, e, lonc;
			double[] wparam = null;
			double beta0;
			int nn, mm;
			int ilonc;

			a = sph[0];
			e = sph[1];
			lonc = parm[6];
			ilonc =(int)(parm[12]+0.001);

			if(PeMacros.PE_SPHERE(e))
				mm = 3;
			else
				switch(ilonc) {
				case 0:
				case 1:
				case 2:
					mm = 3;
					break;
				case 3:
					mm = 21;
					break;
				default:
					mm = 3;
					break;
				}
			nn = 2;
			iv = new int[nn];
			dv = new double[mm];
			if( iv == null || dv == null)
				return null;
			iv[0]=nn;
			iv[1]=mm;

			if(PeMacros.PE_SPHERE(e)) {
				// dv[0] is twice the chosen radius; a sphere with a = 1 gives dv[0] = 2.
				dv[0] = 2.0 * a;
				dv[1] = Math.Cos(lonc);
				dv[2] = Math.Sin(lonc);
			} else {
				switch(ilonc) {
				case 0:
					dv[0]=2.0 * a;
					dv[1]=Math.Cos(lonc);
					dv[2]=Math.Sin(lonc);
					break;
				case 1:
					dv[0]= 2.0 * a * Math.Sqrt(1.0 - e);
					dv[1]=Math.Cos(lonc);
					dv[2]=Math.Sin(lonc);
					break;
				case 2:
					dv[0]=2.0 * PeMath.auth_r(a, e);
					dv[1]=Math.Cos(lonc);
					dv[2]=Math.Sin(lonc);
					break;
				case 3:
					dv[0] = 2.0 * PeMath.auth_r(a, e);
					wparam = new double[dv.Length - 3];
					PeMath3.beta_authalic_constants(e, wparam, 0);
					// The 18 coefficients must exist before beta0, the converted parm[6], can be
					// found. Its cosine and sine then fill dv[1] and dv[2].
					beta0 = PeMath3.phi_to_beta_wconst(e, lonc, wparam);
					Array.Copy(wparam, 0, dv, 3, wparam.Length);
					dv[1]=Math.Cos(beta0);
					dv[2]=Math.Sin(beta0);
					break;
				default:
					dv[0]=2.0 * a;
					dv[1]=Math.Cos(lonc);
					dv[2]=Math.Sin(lonc);
					break;
				}
			}
			return new PeConstants() { ivals = iv, dvals = dv };
		}
		internal static PeProjListEntry vector =
			new PeProjListEntry(43133, "ESRI", "10.1.0", "Lambert_Azimuthal_Equal_Area_Auxiliary_Sphere",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));
	}
}
