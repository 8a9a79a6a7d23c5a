/*
 * Provides the horizon, defaults and PCS-info callbacks registered under code 43040 through the
 * static vector entry. Both horizons are built by circleSetup around lam0 = parm[2] and phi0 =
 * parm[6], with a 20 degree tolerance given in radians and a factor of 0.25. The projected horizon
 * is that circle run through PePrjNewZealandMapGrid.forward.
 */
using System;

namespace ESRI.ArcGIS.PE {
    class PeHznNewZealandMapGrid {
		
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm) {
			PeHorizon[] horiz = null;
			double r_major;
			double r_minor;
			double lam0;
			double phi0;
			double tolerance = (20.0 * (System.Math.PI / 180.0));
	
			r_major = sph[0];
			r_minor = sph[1];
			lam0 = parm[2];
			phi0 = parm[6];
	
			horiz = PeHorizonGCSrtns.circleSetup(r_major, r_minor, lam0, phi0, tolerance, 0.25);

			return horiz;
		}
	
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm) {
			PeHorizon[] horiz = null;
			double r_major;
			double r_minor;
			double lam0;
			double phi0;
			double tolerance = (20.0 * (System.Math.PI / 180.0));
	
			r_major = sph[0];
			r_minor = sph[1];
			lam0 = parm[2];
			phi0 = parm[6];
	
			horiz = PeHorizonPCSrtns.circleSetup(r_major, r_minor, lam0, phi0, tolerance, 0.25);
	
			// The circle's vertices are projected in place into horiz[0].coord; a null result from
			// circleSetup is returned unchanged.
			if ( horiz != null )
			PePrjNewZealandMapGrid.forward(sph, parm, horiz[0].size, horiz[0].coord, null, null);
	
			return horiz;
		}
	
		internal static int defaults(PeParameter[] parms) {
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100011);
	        parms[6] = PeParmList.getParameter(100021);
       
			// Returns 4, the number of slots filled (0, 1, 2 and 6), not the highest index.
			return 4;
		}
	
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm) {
			double phic = parm[6];
			double blim = PeMacros.PE_DEG_TO_RAD(70.0);
	
			// When the central latitude lies within 70 degrees of the equator, neither pole is
			// flagged. Otherwise only the pole on its side gets location 2 and geometry 1; for
			// example, a phic of -80 degrees flags the south pole.
			if ( PeMacros.PE_ABS(phic) < blim ) {
				pcsinfo.north_pole_location = 0;
				pcsinfo.north_pole_geometry = 0;
				pcsinfo.south_pole_location = 0;
				pcsinfo.south_pole_geometry = 0;
			} else if ( phic > 0 ) {
				pcsinfo.north_pole_location = 2;
				pcsinfo.north_pole_geometry = 1;
				pcsinfo.south_pole_location = 0;
				pcsinfo.south_pole_geometry = 0;
			} else {
				pcsinfo.north_pole_location = 0;
				pcsinfo.north_pole_geometry = 0;
				pcsinfo.south_pole_location = 2;
				pcsinfo.south_pole_geometry = 1;
			}
	
			pcsinfo.is_central_meridian_vertical = false;
			pcsinfo.central_meridian = (parm[2] / ang);
	
			return 0;
		}
	
		internal static PeHorzListEntry vector = new PeHorzListEntry(
													43040,
													new PeHorizonFunction(horizonGCS),
													new PeHorizonFunction(horizonPCS),
													null,
													null,
													new PePCSDefaultsFunction(defaults),
													new PePCSInfoFunction(pcsinfo)
													);
	}
}
