/*
 * Provides the horizon, defaults and PCS-info callbacks registered under code 43042 through the
 * static vector entry. The projected horizon is a world outline from worldStraightLinePolesSetup
 * run through PePrjWinkelTripel.forward. pcsinfo picks the pole geometry from parm[3].
 */
using System;

namespace ESRI.ArcGIS.PE {
	class PeHznWinkelTripel {
		
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm) {
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}
	
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm) {
			PeHorizon[] horiz = null;
	
			horiz = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.1, 89.0, 2.0e-13);
	
			// Sets the caller's parm[2] to 0 before projecting, even when no outline was built, so
			// the outline is projected with parm[2] at zero.
			parm[2] = 0;
			if ( horiz != null )
				PePrjWinkelTripel.forward(sph, parm, horiz[0].size, horiz[0].coord, null, null);
	
			return horiz;
		}
	
		internal static int defaults(PeParameter[] parms) {
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			parms[3] = PeParmList.getParameter(100025);
	
			return 4;
		}
	
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm) {
			double lat = parm[3];
	
			pcsinfo.north_pole_location = 1;
			pcsinfo.south_pole_location = 1;
			// Pole geometry 1 is used only when |parm[3]| equals PI/2 by PE_EQ. Any other value,
			// such as 0, gives geometry 2 and sets is_densification_needed.
			if ( PeMacros.PE_EQ(PeMacros.PE_ABS(lat), (System.Math.PI * 0.5)) ) {
				pcsinfo.north_pole_geometry = 1;
				pcsinfo.south_pole_geometry = 1;
			} else {
				pcsinfo.north_pole_geometry = 2;
				pcsinfo.south_pole_geometry = 2;
				pcsinfo.is_densification_needed = true;
			}
	
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = (parm[2] / ang);
	
			return 0;
		}
	
		internal static PeHorzListEntry vector = new PeHorzListEntry(
													43042,
													new PeHorizonFunction(horizonGCS),
													new PeHorizonFunction(horizonPCS),
													null,
													null,
													new PePCSDefaultsFunction(defaults),
													new PePCSInfoFunction(pcsinfo)
													);
	}
}
