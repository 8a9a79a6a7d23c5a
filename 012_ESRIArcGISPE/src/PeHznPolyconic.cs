namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Horizon definition for Polyconic: the whole world is valid and the poles lie on the edge.
	/// </summary>
	internal class PeHznPolyconic
	{
		static internal PeHorizon[] horizonGCS(double[]sph, double[]parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}
		static internal PeHorizon[] horizonPCS(double[]sph, double[]parm)
		{
			PeHorizon[] hrzn = null;
			hrzn = PeHorizonPCSrtns.worldPointPolesSetup(0.25, 0.0000000000002);
			// The outline is projected about CM 0. This writes into the caller's parm array.
			parm[PeConvert.PROJECTIONPARM_CM] = 0.0;
			if(hrzn != null)
			{
				PePrjPolyconic.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);
			}
			return hrzn;
		}
		static internal int defaults(PeParameter[] parms)
		{
			parms[PeConvert.PROJECTIONPARM_FE] = PeParmList.getParameter(PeConvert.PARM_STD_FE);
			parms[PeConvert.PROJECTIONPARM_FN] = PeParmList.getParameter(PeConvert.PARM_STD_FN);
			parms[PeConvert.PROJECTIONPARM_CM] = PeParmList.getParameter(PeConvert.PARM_STD_CMLNG);
			// Slot 6 is the latitude of origin that the azimuthal code reads as phic. Its default
			// comes from parameter code 100021.
			parms[6] = PeParmList.getParameter(100021);
			return 4;
		}
		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double []sph, double ang, double []parm)
		{
			pcsinfo.north_pole_location = PeHorizon.HORIZON_POLES_EDGE;
			pcsinfo.north_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_INSIDE;
			pcsinfo.south_pole_location = PeHorizon.HORIZON_POLES_EDGE;
			pcsinfo.south_pole_geometry = PeHorizon.HORIZON_POLES_ENTIRELY_INSIDE;

			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;

			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[PeConvert.PROJECTIONPARM_CM]/ang;
			return 0;
		}
		static internal PeHorzListEntry vector = new PeHorzListEntry(
			PeCoordSysDecoder.PE_CALC_HORZ_NEW_POLYCONIC,
			horizonGCS,
			horizonPCS,
			null,
			null,
			defaults,
			pcsinfo
		);
	}
}
