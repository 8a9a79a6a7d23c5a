/*
 * Equidistant cylindrical projection on a sphere of radius sph[0], registered as method 43002;
 * forward and inverse convert coord pairs in place and return n_in.
 */
using System;

namespace ESRI.ArcGIS.PE {
	internal class PePrjEquidistantCylindrical {
		static internal PeProjListEntry vector = new PeProjListEntry(
			43002,
			"ESRI","10.1.0",
			"Equidistant_Cylindrical",
			forward,
			inverse,
			null
		);

		internal static int forward (
			double[] sph, double[] parm, int n_in,
			double[,] coord, int[] iconst, double[] dconst) {
			double J;
			double X,Y,L;
			double cosphs;
			double a, phis, lam0;
			int k, n_out;

			a		= sph[0];
			lam0	= parm[PeDefs.PE_PARM_LAM0];
			phis	= parm[PeDefs.PE_PARM_PHI1];

			// X scales the longitude offset from lam0 by a·cos(phi1) and Y scales latitude by a;
			// with a=6378137, phi1=0, lam0=0 and latitude 0.1 rad, Y is 637813.7.
			cosphs	= a*Math.Cos(phis);
			n_out	= 0;

			for (k=0;k<n_in;k++) {
				J	= coord[k,1];
				L	= PeMath.delta(coord[k,0]-lam0);

				X	= cosphs*L;
				Y	= a*J;

				coord[k,0]= X;
				coord[k,1]= Y;

				n_out++;
			}/* k loop */

			return n_out;
		}

		internal static int inverse (
			double[] sph, double[] parm, int n_in,
			double[,] coord, int[] iconst, double[] dconst) {
			double J;
			double X,Y,L;
			double cosphs;
			double a, phis, lam0;
			int k, n_out;

			a		= sph[0];
			lam0	= parm[PeDefs.PE_PARM_LAM0];
			phis	= parm[PeDefs.PE_PARM_PHI1];

			cosphs	= a*Math.Cos(phis);
			n_out	= 0;

			for (k=0;k<n_in;k++) {
				X	= coord[k,0];
				Y	= coord[k,1];

				// Divides out the same factors, then adds lam0 back and normalizes the longitude
				// with PeMath.delta.
				J	= Y/a;
				L	= X/cosphs;

				coord[k,1]= J;
				coord[k,0]= PeMath.delta(L+lam0);

				n_out++;
			}/* k loop */

			return n_out;
		}
	}
}
