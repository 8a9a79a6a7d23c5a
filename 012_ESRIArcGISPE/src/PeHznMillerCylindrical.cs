/*
 * Provides the horizon, defaults and PCS-info callbacks registered under code 43003 through the
 * static vector entry. Geographic horizons come from the shared normal-cylindrical routine. The
 * projected horizon is a fixed rectangle scaled by r_major = sph[0].
 */
using System;

namespace ESRI.ArcGIS.PE {
	class PeHznMillerCylindrical {
	
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm) {
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}
	
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm) {
			PeHorizon[] horiz = null;
			double r_major;
	
			r_major = sph[0];
			// Builds one horizon of two points, the opposite corners of a rectangle. x runs from
			// -r_major*PI to r_major*PI, with both ends shifted by 1e-06. Each y is r_major times
			// the log of the tangent of a fixed angle, divided by 0.8.
			horiz = new PeHorizon[1];
	
			if ( horiz != null ) {
				horiz[0] = new PeHorizon();
				horiz[0].nump = 1;
				horiz[0].kind = 0;
				horiz[0].inclusive = 1;
				horiz[0].replicate = 0;
	
				horiz[0].size = 2;
				horiz[0].coord = new double[horiz[0].size, 2];
				if ( horiz[0].coord != null ) {
					horiz[0].coord[0,0] = -r_major * System.Math.PI + 1e-06;
					horiz[0].coord[0,1] =  r_major * System.Math.Log(System.Math.Tan(0.15707963267948966)) / 0.8;
					horiz[0].coord[1,0] =  r_major * System.Math.PI + 1e-06;
					horiz[0].coord[1,1] =  r_major * System.Math.Log(System.Math.Tan(1.413716694115407)) / 0.8;
				} else
					horiz = null;
			}
	
			return horiz;
		}
	
		internal static int defaults(PeParameter[] parms) {
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
	
			// Returns the number of parameter slots filled, here indices 0 to 2.
			return 3;
		}
	
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm) {
			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry = 2;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry = 2;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.is_pannable_rectangle = true;
			// Expresses parm[2] in units of ang by dividing by it.
			pcsinfo.central_meridian = (parm[2] / ang);
	
			return 0;
		}
		
		internal static PeHorzListEntry vector = new PeHorzListEntry(
													43003,
													new PeHorizonFunction(horizonGCS),
													new PeHorizonFunction(horizonPCS),
													null,
													null,
													new PePCSDefaultsFunction(defaults),
													new PePCSInfoFunction(pcsinfo)
													);
	
	}
}
