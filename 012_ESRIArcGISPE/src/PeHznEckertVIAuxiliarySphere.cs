/*
 * Registers the horizon, defaults and info routines for the Eckert VI auxiliary-sphere case,
 * mostly by delegation. The geographic horizon comes from PeHorizonGCSrtns.normalCylindrical. The
 * projected horizon is a world outline passed to PePrjEckertVIAuxiliarySphere.forward, and pcsinfo
 * reuses PeHznEckertI.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznEckertVIAuxiliarySphere
	{

		static internal PeHorzListEntry vector = new PeHorzListEntry(
            43110,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo)
			);

		static internal PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
		    return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		static internal PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
		    double limit_n = 89.0;
		    PeHorizon[] horiz_arr;

		    // The outline is built with 0.25, 0.1, limit_n of 89 and 2e-13. parm[2] is then
		    // zeroed, which changes the caller's array, and only the first horizon is projected.
		    horiz_arr = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.1, limit_n, 2.0e-13);
		    parm[2] = 0.0;

			if (horiz_arr != null)
			{
				PePrjEckertVIAuxiliarySphere.forward(sph, parm, 
					horiz_arr[0].size, horiz_arr[0].coord, null, null);
			}
			return horiz_arr;
		}

		/// <summary>
		/// Fills slots 0, 1, 2 and 12 from the parameter list and returns 4, the count filled.
		/// </summary>
		static internal int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter( 100001 );
			parms[1] =  PeParmList.getParameter( 100002 );
			parms[2] =  PeParmList.getParameter( 100010 );
			parms[12] =  PeParmList.getParameter( 100035 );
			return 4;
		}

		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
		    return PeHznEckertI.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}
	}
}
