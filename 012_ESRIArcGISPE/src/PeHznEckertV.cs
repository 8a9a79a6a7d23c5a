/*
 * Horizon callbacks registered under id 43011, built like the Aitoff set. The PCS outline comes
 * from worldStraightLinePolesSetup with parm[2] forced to 0 before PePrjEckertV.forward, and
 * pcsinfo is taken unchanged from PeHznEckertI.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznEckertV
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] hrzn = null;

			hrzn = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.1, 89, 2.0e-13);

			// As in the Aitoff version, this overwrites the caller's parm[2] before projecting.
			parm[2] = 0.0; 
			if (hrzn != null)
				PePrjEckertV.forward(sph, parm, hrzn[0].size, hrzn[0].coord, null, null);

			return hrzn;
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			return 3;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			return PeHznEckertI.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			43011, 
			new PeHorizonFunction(horizonGCS), 
			new PeHorizonFunction(horizonPCS), 
			null, null, 
			new PePCSDefaultsFunction(defaults), 
			new PePCSInfoFunction(pcsinfo)
			);
	}
}
