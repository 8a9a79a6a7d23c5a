/*
 * Computes horizons for an azimuthal equal-area projection on an auxiliary sphere. When parm[12]
 * rounds to 3 and the ellipsoid is not a sphere, the work is done in authalic latitude. A center
 * within about 2e-7 radians of a pole gets a whole-world band in the GCS horizon and a ring around
 * the far pole in the PCS horizon. Any other center gets a circle of radius 179.75 degrees around
 * it. The GCS horizon converts latitudes back from authalic form afterwards. The PCS horizon
 * instead rewrites the caller's sph and parm to describe the authalic sphere before projecting.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PeHznLambertAzimuthalEqualAreaAuxiliarySphere
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry(43133,
			new PeHorizonFunction(PeHznLambertAzimuthalEqualAreaAuxiliarySphere.horizonGCS),
			new PeHorizonFunction(PeHznLambertAzimuthalEqualAreaAuxiliarySphere.horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(PeHznLambertAzimuthalEqualAreaAuxiliarySphere.defaults),
			new PePCSInfoFunction(PeHznLambertAzimuthalEqualAreaAuxiliarySphere.pcsinfo));

		// constants     
		private const double DT = 0.25;
		private const double HALF_PI = 1.5707963267948966;
		private const double TWO_PI = 6.283185307179586;
		private const double D2R = 0.017453292519943295;
		/// <summary>
		/// Value of parm[12] that selects iterative authalic conversion.
		/// </summary>
		private const int AUTH_FORMAT_ITERATIVE = 3;

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			PeHorizon[] horizon;
			double a = sph[0];
			double e = sph[1];
			double x0 = parm[2];
			double center_lat = parm[6];
			double az_lim;
			double x_rad;

			// Coefficient buffer filled by beta_authalic_constants and reused for each latitude
			// conversion in both directions.
			double[] a_poly = new double[18];  // max order=17
			double center_lat_use;

			int auth_order;
			int j, k;
			bool isauth = false;

			// Adding 0.001 before truncating turns a stored 2.9999 into 3 instead of 2.
			auth_order = (int) (parm[12] + 0.001);
			if (!PeMacros.PE_SPHERE(e) && auth_order == AUTH_FORMAT_ITERATIVE)
				isauth = true;
			if (isauth)
			{
				int AuthType = auth_order;
				switch (AuthType)
				{
					case AUTH_FORMAT_ITERATIVE:
						PeMath3.beta_authalic_constants(e, a_poly, 3);
						break;
				}
				center_lat_use = PeMath3.phi_to_beta_wconst(e, center_lat, a_poly);

				// HALF_PI minus 2e-7. In the authalic case it is converted to beta too, so it is
				// compared with a center latitude of the same kind.
				x_rad = 1.5707961267948967;
				x_rad = PeMath3.phi_to_beta_wconst(e, x_rad, a_poly);
			}
			else
			{
				center_lat_use = center_lat;
				x_rad = 1.5707961267948967;
			}

			// determine near pole or full hemisphere
			if (PeMacros.PE_ABS(center_lat_use) > x_rad)
			{
				// The longitude span runs 2e-7 past ±2pi, so the band covers every longitude.
				double dlam1 = -TWO_PI - 2.0E-7;
				double dlam2 = TWO_PI + 2.0E-7;
				double dphi1;
				double dphi2;
				// For a north center the band runs from -x_rad up to the north pole. This leaves
				// out only a sliver at the far pole; the south case mirrors it.
				if (center_lat > 0.0)
				{
					dphi1 = -x_rad;
					dphi2 = HALF_PI;
				}
				else
				{
					dphi1 = -HALF_PI;
					dphi2 = x_rad;
				}
				horizon = new PeHorizon[1];
				if (horizon != null)
				{
					horizon[0] = new PeHorizon();
					horizon[0].nump = 1;
					horizon[0].kind = 0;
					horizon[0].inclusive = 1;
					horizon[0].replicate = 0;
					// Two points, the opposite corners (dlam1, dphi1) and (dlam2, dphi2) of the
					// band.
					horizon[0].size = 2;
					horizon[0].coord = new double[horizon[0].size,2];
					if (horizon[0].coord != null)
					{
						horizon[0].coord[0, 0] = dlam1;
						horizon[0].coord[0, 1] = dphi1;
						horizon[0].coord[1, 0] = dlam2;
						horizon[0].coord[1, 1] = dphi2;
					}
					else
						horizon = null;
				}
			}
			else
			{
				// 179.75 degrees, a quarter degree short of the antipode, traced in DT = 0.25
				// steps.
				az_lim = 179.75 * D2R;
				horizon = PeHorizonGCSrtns.circleSetup(a, 0.0, x0, center_lat_use, az_lim, DT);
			}

			// convert iterative format
			if (isauth && horizon != null)
			{
				// Only column 1 (latitude) is mapped from beta back to geodetic latitude;
				// longitudes are unchanged.
				for (k = 0; k < horizon[0].nump; k++)
				{
					if (horizon[k].coord != null)
					{
						for (j = 0; j < horizon[k].size; j++)
						{
							// convert from beta to phi                                         
							double phi = PeMath3.beta_to_phi_wconst(e, horizon[k].coord[j, 1], a_poly);
							horizon[k].coord[j, 1] = phi;
						}
					}
				}
			}
			return horizon;
		}


		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] horizon;
			double a = sph[0];
			double e = sph[1];
			double x0 = parm[2];
			double center_lat = parm[6];
			double dt = DT;
			double dd2r = D2R;
			double center_use = center_lat;
			double dr2d;
			int sizemax;
			int auth_order;
			bool isauth = false;

			// check to see if we need convert to various authalic foramts
			auth_order = (int) (parm[12] + 0.001);
			if (!PeMacros.PE_SPHERE(e) && auth_order == AUTH_FORMAT_ITERATIVE)
				isauth = true;

			if (isauth)
			{
				int AuthType = auth_order;
				switch (AuthType)
				{
					case AUTH_FORMAT_ITERATIVE:
						// first convert to authalic sphere, we do this just do
						// in one place, then we straightforwardly call the sphere
						// forward.
						center_use = PeMath.phi_to_beta(e, center_lat);
						// Writes into the caller's parm and sph: the center becomes authalic,
						// parm[12] becomes 0, and the ellipsoid becomes a sphere of authalic
						// radius. The forward call below then uses sphere formulas, and the caller
						// keeps these changes.
						parm[6] = center_use;
						parm[12] = 0.0;  // for use in sphere formulae below
						sph[0] = PeMath.auth_r(a, e);
						sph[1] = 0.0;
						break;
					default:
						center_use = center_lat;
						break;
				}
			}

			// determine near pole or full hemisphere
			if (HALF_PI - PeMacros.PE_ABS(center_use) < 2.0E-7)
			{
				// A latitude 2e-7 short of the opposite pole; for a north center this is about
				// -pi/2.
				dr2d = -1.5707961267948964 * PeMacros.PE_SGN(1.0, center_use);
				// 360 / 0.25 + 0.5 truncates to 1440 steps.
				sizemax = (int) (360.0/dt + 0.5);
				horizon = new PeHorizon[1];
				if (horizon != null)
				{
					horizon[0] = new PeHorizon();
					horizon[0].nump = 1;
					horizon[0].kind = 1;
					horizon[0].inclusive = 1;
					horizon[0].replicate = 0;
					// One extra slot, so the ring ends on its first vertex.
					horizon[0].size = sizemax + 1;
					horizon[0].coord = new double[horizon[0].size,2];
					if (horizon[0].coord != null)
					{
						// For a north center, X starts at pi and falls by 0.25 degrees each step,
						// reaching -179.75 degrees at index 1439. For a south center, X starts at
						// -pi and rises.
						double X = PeMacros.PE_SGN(Math.PI, center_lat);
						double Y = dd2r * -PeMacros.PE_SGN(dt, center_use);
						int j;
						for (j = 0; j < sizemax; j++)
						{
							horizon[0].coord[j, 0] = X;
							horizon[0].coord[j, 1] = dr2d;
							X += Y;
						}
						horizon[0].coord[j, 0] = horizon[0].coord[0, 0];
						horizon[0].coord[j, 1] = horizon[0].coord[0, 1];
					}
					else
						horizon = null;
				}
			}
			else
			{
				// Circle radius of 179.75 degrees, as in horizonGCS.
				dr2d = 179.75 * dd2r;
				// a was read before sph[0] was replaced, so the circle uses the original
				// semi-major axis.
				horizon = PeHorizonPCSrtns.circleSetup(a, 0.0, x0, center_use, dr2d, dt);
			}
			// Projects the outline with sph and parm as possibly rewritten above.
			if (horizon != null)
				sizemax = PePrjLambertAzimuthalEqualAreaAuxiliarySphere.forward(sph, parm, horizon[0].size, horizon[0].coord, null,
					null);
			return horizon;
		}
		//---------------------------------------------------------------------
		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			parms[6] = PeParmList.getParameter(100021);
			parms[12] = PeParmList.getParameter(100035);
			// Five slots filled: 0, 1, 2, 6 and 12.
			return 5;
		}

		//---------------------------------------------------------------------
		internal static int pcsinfo(PePCSInfo pcsinfo,
		PeProjcs projcs,
		double[] sph,
		double ang,
		double[] parm)
		{
			return PeHznLambertAzimuthalEqualArea.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}
	}
}
