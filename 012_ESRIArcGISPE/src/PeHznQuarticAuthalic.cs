/*
 * Registers horizon routines for a world projection. The geographic horizon uses the shared
 * normal-cylindrical routine. The projected horizon is a world outline with point poles from a
 * shared setup routine, projected through PePrjQuarticAuthalic.forward with the central meridian
 * zeroed in the caller's parm array. pcsinfo reports a whole-world view with a vertical central
 * meridian.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznQuarticAuthalic
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry(43022,
			new PeHorizonFunction(PeHznQuarticAuthalic.horizonGCS),
			new PeHorizonFunction(PeHznQuarticAuthalic.horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(PeHznQuarticAuthalic.defaults),
			new PePCSInfoFunction(PeHznQuarticAuthalic.pcsinfo));

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] horizon = null;
			horizon = PeHorizonPCSrtns.worldPointPolesSetup(.25, 2e-13);
			// Zeroed before projecting even if the setup failed; the caller's array changes either
			// way.
			parm[2] = 0.0;
			if (horizon != null)
				PePrjQuarticAuthalic.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
			return horizon;
		}

		//---------------------------------------------------------------------
		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			return 3;
		}

		//---------------------------------------------------------------------
		internal static int pcsinfo(PePCSInfo pcsinfo,
		PeProjcs projcs,
		double[] sph,
		double ang,
		double[] parm)
		{
			// Both poles are reported with location and geometry code 1, the same values as the
			// point-pole outline used above.
			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry = 1;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry = 1;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_central_meridian_vertical = true;
			// parm[2] is in radians, and dividing by ang gives the unit of ang. For example, pi/2
			// with ang = pi/180 gives 90.
			pcsinfo.central_meridian = parm[2]/ang;

			return 0;
		}
	}
}
