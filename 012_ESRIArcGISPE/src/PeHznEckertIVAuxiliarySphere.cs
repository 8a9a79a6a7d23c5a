/*
 * Builds the horizon for this auxiliary-sphere projection. A world outline with straight-line
 * poles comes from a shared setup routine and is projected through the projection's forward
 * function. The central meridian is zeroed first, in the caller's parm array. Defaults add slot 12
 * to the usual three, and projection info is taken from PeHznEckertI.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznEckertIVAuxiliarySphere
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry(43112,
			new PeHorizonFunction(PeHznEckertIVAuxiliarySphere.horizonGCS),
			new PeHorizonFunction(PeHznEckertIVAuxiliarySphere.horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(PeHznEckertIVAuxiliarySphere.defaults),
			new PePCSInfoFunction(PeHznEckertIVAuxiliarySphere.pcsinfo));

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] horizon;
			horizon = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.1,
				89.0, 2e-13);
			// Changes the caller's array; the outline is projected about meridian 0.
			parm[2] = 0.0;
			// If the setup returns null, the method returns null without calling forward.
			if (horizon != null)
				PePrjEckertIVAuxiliarySphere.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
			return horizon;
		}
		//---------------------------------------------------------------------
		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			parms[12] = PeParmList.getParameter(100035);
			// Returns how many slots were filled (0, 1, 2 and 12), not the highest index.
			return 4;
		}

		//---------------------------------------------------------------------
		internal static int pcsinfo(PePCSInfo pcsinfo,
		PeProjcs projcs,
		double[] sph,
		double ang,
		double[] parm)
		{
			return PeHznEckertI.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}
	}
}
