/*
 * Covers the whole world: the geographic horizon is the normal cylindrical one. The projected
 * horizon is a world outline with straight-line poles, run through the forward projection. pcsinfo
 * describes both poles as lines on the edge of that outline.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Times horizons: the whole world, with the poles drawn as straight lines.
	/// </summary>
	internal class PeHznTimes
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.1, 89.0, 2.0e-13);
			// Slot 2 holds the central meridian (see defaults); zeroing it before forward projects
			// the outline about meridian zero. This writes into the caller's parm array.
			parm[2] = 0.0;
			if (hrzn != null)
				PePrjTimes.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);
			return hrzn;
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			// Three slots are filled, 0 to 2, so the count returned is 3.
			return 3;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
			pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
			pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_central_meridian_vertical = true;
			// Dividing by ang turns radians into the caller's angular unit: with ang equal to the
			// radians in a degree, a central meridian of π/18 gives 10.
			pcsinfo.central_meridian = parm[2] / ang;
			return 0;
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_TIMES,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null, null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}
}
