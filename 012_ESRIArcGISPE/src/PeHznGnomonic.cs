/*
 * Gives the gnomonic projection its horizon and pole description. The valid region is always a
 * circle of 75 degrees angular radius around the origin (longitude PE_PARM_LAM0, latitude
 * PE_PARM_PHI0). horizonGCS returns that circle as geographic points, and horizonPCS
 * forward-projects the same circle. pcsinfo classifies each pole against that fixed radius, and
 * the vector entry registers the callbacks.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznGnomonic
	{
		static internal PeHorizon[] horizonGCS(double[]sph, double[]parm)
		{
			PeHorizon[] hrzn = null;
			// sph[0] is passed as the first argument of circleSetup, the slot where the azimuthal
			// equidistant code passes the semimajor axis.
			double ang = sph[0];
			double lamc = parm[PeDefs.PE_PARM_LAM0];
			double phic = parm[PeDefs.PE_PARM_PHI0];
			double d2r = PeDefs.PE_PI180;
			// The radius is fixed at 75 degrees whatever the spheroid, so pcsinfo's 15 degree
			// limit (90 - 75) depends on this value.
			double r = 75.0 * d2r;
			hrzn = PeHorizonGCSrtns.circleSetup(ang, 0.0, lamc, phic, r, PeMath.PE_QUARTER);
			return hrzn;
		}
		static internal PeHorizon[] horizonPCS(double[]sph, double[]parm)
		{
			PeHorizon[] hrzn = null;
			double ang = sph[0];
			double lamc = parm[PeDefs.PE_PARM_LAM0];
			double phic = parm[PeDefs.PE_PARM_PHI0];
			double d2r = PeDefs.PE_PI180;
			double r = 75.0 * d2r;
			hrzn = PeHorizonPCSrtns.circleSetup(ang, 0.0, lamc, phic, r, PeMath.PE_QUARTER);
			if(hrzn != null)
			{
				// The circle is handed to the gnomonic forward projection before return, so the
				// PCS horizon is in projected units.
				PePrjGnomonic.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);
			}
			return hrzn;
		}
		static internal int defaults(PeParameter[] parms)
		{
			parms[PeDefs.PE_PARM_X0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[PeDefs.PE_PARM_Y0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[PeDefs.PE_PARM_LAM0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_LONGITUDE_OF_ORIGIN);
			parms[PeDefs.PE_PARM_PHI0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN);
			// Four slots are filled: false easting, false northing, longitude of origin and
			// latitude of origin.
			return 4;
		}
		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double []sph, double ang, double []parm)
		{
			double lat0 = parm[PeDefs.PE_PARM_PHI0];
			pcsinfo.is_horizon_edge_duplicated = false;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = false;
			// A pole lies 90 - |lat0| degrees from the origin and falls inside the 75 degree
			// horizon only when |lat0| exceeds 15 degrees. Example: lat0 = 20 degrees puts the
			// north pole 70 degrees away (inside) and the south pole 110 degrees away (outside).
			// lat0 = 10 degrees leaves both outside.
			double low_limit = 15.0 * PeDefs.PE_PI180;
			if(PeMacros.PE_ABS(lat0) < low_limit)
			{
				pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
				pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
				pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
			}
			else if(PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), low_limit))
			{
				if(lat0 > 0.0)
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				}
				else
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				}
			}
			else
			{
				if(lat0 > 0.0)
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				}
				else
				{
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				}
			}
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[PeDefs.PE_PARM_LAM0]/ang;
			return 0;
		}
		/// <summary>
		/// Registers the gnomonic callbacks, with two callback slots left null.
		/// </summary>
		static internal PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_GNOMONIC,
			horizonGCS,
			horizonPCS,
			null,
			null,
			defaults,
			pcsinfo
		);
	}
}
