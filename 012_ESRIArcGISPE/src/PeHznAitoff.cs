/*
 * Supplies the horizon callbacks registered under id 43043. horizonGCS hands the work to
 * PeHorizonGCSrtns.normalCylindrical. horizonPCS builds a whole-world outline with
 * worldPointPolesSetup, sets parm[2] to 0 and runs the first horizon's points through
 * PePrjAitoff.forward. defaults fills three parameter slots, and pcsinfo marks both poles and a
 * convex whole-world horizon.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznAitoff
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;

			hrzn = PeHorizonGCSrtns.normalCylindrical(sph, parm);

			return hrzn;
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;
			hrzn = PeHorizonPCSrtns.worldPointPolesSetup(0.25, 2.0e-13);

			// Writing 0 here changes the caller's array, so any later reader of parm[2] sees 0.
			parm[2] = 0.0;
			if (hrzn != null)
				PePrjAitoff.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);

			return hrzn;
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			// The return value matches the number of slots filled.
			return 3;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry = 1;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry = 1;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;

			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[2]/ang;

			return 0;
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			43043, 
			new PeHorizonFunction(horizonGCS), 
			new PeHorizonFunction(horizonPCS), 
			null, null, 
			new PePCSDefaultsFunction(defaults), 
			new PePCSInfoFunction(pcsinfo)
			);
	}
}
