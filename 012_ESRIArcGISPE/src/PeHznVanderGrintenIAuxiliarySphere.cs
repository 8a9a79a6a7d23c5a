namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Van der Grinten I on an auxiliary sphere: the Van der Grinten I horizon, projected with the
	/// auxiliary-sphere variant.
	/// </summary>
	internal class PeHznVanderGrintenIAuxiliarySphere
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] horizon = PeHorizonPCSrtns.worldPointPolesSetup(.25, 2e-13);
			// The central meridian in slot 2 is set to zero in the caller's array before forward,
			// so the outline is projected about meridian zero.
			parm[2] = 0.0;
			if (horizon != null)
				PePrjVanderGrintenIAuxiliarySphere.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
			return horizon;
		}

		internal static int defaults(PeParameter[] parms)
		{
			PeHznVanderGrintenI.defaults(parms);
			parms[12] = PeParmList.getParameter(PeParameterDefs.PE_PAR_AUXILIARY_SPHERE_TYPE);
			return 4;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			return PeHznVanderGrintenI.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_VAN_DER_GRINTEN_I_AUXS,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null, null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}
}
