namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Horizon definition for Gnomonic: valid only within 75° of the centre, because the projection
	/// diverges at 90°.
	/// </summary>
	internal class PeHznGnomonic
	{
		static internal PeHorizon[] horizonGCS(double[]sph, double[]parm)
		{
			PeHorizon[] hrzn = null;
			double ang = sph[0];
			double lamc = parm[PeConvert.PROJECTIONPARM_LOR];
			double phic = parm[PeConvert.PROJECTIONPARM_LAR];
			double d2r = PeMath.PE_DEG_TO_RAD;
			// This is the 75° angular radius of the valid cap around (LOR, LAR).
			double r = 75.0 * d2r;
			hrzn = PeHorizonGCSrtns.circleSetup(ang, 0.0, lamc, phic, r, PeMath.PE_QUARTER);
			return hrzn;
		}
		static internal PeHorizon[] horizonPCS(double[]sph, double[]parm)
		{
			PeHorizon[] hrzn = null;
			double ang = sph[0];
			double lamc = parm[PeConvert.PROJECTIONPARM_LOR];
			double phic = parm[PeConvert.PROJECTIONPARM_LAR];
			double d2r = PeMath.PE_DEG_TO_RAD;
			double r = 75.0 * d2r;
			hrzn = PeHorizonPCSrtns.circleSetup(ang, 0.0, lamc, phic, r, PeMath.PE_QUARTER);
			if(hrzn != null)
			{
				PePrjGnomonic.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);
			}
			return hrzn;
		}
		static internal int defaults(PeParameter[] parms)
		{
			parms[PeConvert.PROJECTIONPARM_FE] = PeParmList.getParameter(PeConvert.PARM_STD_FE);
			parms[PeConvert.PROJECTIONPARM_FN] = PeParmList.getParameter(PeConvert.PARM_STD_FN);
			parms[PeConvert.PROJECTIONPARM_LOR] = PeParmList.getParameter(PeConvert.PARM_STD_LGOFOR);
			parms[PeConvert.PROJECTIONPARM_LAR] = PeParmList.getParameter(PeConvert.PARM_STD_LTOFOR);
			return 4;
		}
		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double []sph, double ang, double []parm)
		{
			double lat0 = parm[PeConvert.PROJECTIONPARM_LAR];
			pcsinfo.is_horizon_edge_duplicated = false;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = false;
			// With a 75° cap, a pole lies within the cap only when the centre latitude is more
			// than 15° from the equator. This limit decides whether each pole is outside, on the
			// edge, or inside.
			double low_limit = (1e7)*PeMath.PE_AUX_NEW_ZERO;
			if(PeMacros.PE_ABS(lat0) < low_limit)
			{
				pcsinfo.north_pole_location = PeHorizon.HORIZON_POLES_OUTSIDE;
				pcsinfo.north_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_OUTSIDE;
				pcsinfo.south_pole_location = PeHorizon.HORIZON_POLES_OUTSIDE;
				pcsinfo.south_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_OUTSIDE;
			}
			else if(PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), low_limit))
			{
				if(lat0 > 0.0)
				{
					pcsinfo.north_pole_location = PeHorizon.HORIZON_POLES_EDGE;
					pcsinfo.north_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_INSIDE;
					pcsinfo.south_pole_location = PeHorizon.HORIZON_POLES_OUTSIDE;
					pcsinfo.south_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_OUTSIDE;
				}
				else
				{
					pcsinfo.north_pole_location = PeHorizon.HORIZON_POLES_OUTSIDE;
					pcsinfo.north_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_OUTSIDE;
					pcsinfo.south_pole_location = PeHorizon.HORIZON_POLES_EDGE;
					pcsinfo.south_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_INSIDE;
				}
			}
			else
			{
				if(lat0 > 0.0)
				{
					pcsinfo.north_pole_location = PeHorizon.HORIZON_POLES_INSIDE;
					pcsinfo.north_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_INSIDE;
					pcsinfo.south_pole_location = PeHorizon.HORIZON_POLES_OUTSIDE;
					pcsinfo.south_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_OUTSIDE;
				}
				else
				{
					pcsinfo.north_pole_location = PeHorizon.HORIZON_POLES_OUTSIDE;
					pcsinfo.north_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_OUTSIDE;
					pcsinfo.south_pole_location = PeHorizon.HORIZON_POLES_INSIDE;
					pcsinfo.south_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_INSIDE;
				}
			}
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[PeConvert.PROJECTIONPARM_LOR]/ang;
			return 0;
		}
		static internal PeHorzListEntry vector = new PeHorzListEntry(
			PeCoordSysDecoder.PE_CALC_HORZ_NEW_GNOMONIC,
			horizonGCS,
			horizonPCS,
			null,
			null,
			defaults,
			pcsinfo
		);
	}
}
