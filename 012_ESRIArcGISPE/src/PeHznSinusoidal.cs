/*
 * Gives the sinusoidal projection its horizon and pole description. The geographic horizon is the
 * shared normal-cylindrical one. The projected horizon is a whole-world outline forward-projected
 * around a zero central meridian. pcsinfo always reports an entire-world, convex region with both
 * poles as edge points.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznSinusoidal
	{
		static internal PeHorizon[] horizonGCS(double[]sph, double[]parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}
		static internal PeHorizon[] horizonPCS(double[]sph, double[]parm)
		{
			PeHorizon[] hrzn = null;
			hrzn = PeHorizonPCSrtns.worldPointPolesSetup(0.25, 0.0000000000002);
			// Setting PE_PARM_LAM0 to zero here overwrites the caller's parm array, centering the
			// projected outline on longitude zero. Any later reader of that array sees the zero.
			parm[PeDefs.PE_PARM_LAM0] = 0.0;
			if(hrzn != null)
			{
				PePrjSinusoidal.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);
			}
			return hrzn;
		}
		static internal int defaults(PeParameter[] parms)
		{
			parms[PeDefs.PE_PARM_X0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[PeDefs.PE_PARM_Y0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[PeDefs.PE_PARM_LAM0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			// Only three defaults exist here: false easting, false northing and central meridian.
			// The return value is that count.
			return 3;
		}
		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double []sph, double ang, double []parm)
		{
			pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
			pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
			pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
			pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;

			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;

			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[PeDefs.PE_PARM_LAM0]/ang;
			return 0;
		}
		static internal PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_SINUSOIDAL,
			horizonGCS,
			horizonPCS,
			null,
			null,
			defaults,
			pcsinfo
		);
	}
}
