/*
 * Reuses the orthographic geographic horizon and PCS info, and builds the projected horizon as a
 * circle. The orthographic defaults are extended with one more parameter.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Orthographic on an auxiliary sphere: the orthographic horizon, projected with the
	/// auxiliary-sphere variant.
	/// </summary>
	internal class PeHznOrthographicAuxiliarySphere
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHznOrthographic.horizonGCS(sph, parm);
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			// forward projects the circle's points in place in horizon[0].coord; when circleSetup
			// gives no horizon, nothing is projected and null comes back.
			PeHorizon[] horizon = PeHorizonPCSrtns.circleSetup(sph[0], 0.0, parm[10], parm[11], 1.5707763267948966, 0.1);
			if (horizon != null)
				PePrjOrthographicAuxiliarySphere.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
			return horizon;
		}

		internal static int defaults(PeParameter[] parms)
		{
			PeHznOrthographic.defaults(parms);
			// The orthographic defaults fill their slots first and the count they return is
			// discarded; slot 12 is then added, and this projection's own count, 5, is returned.
			parms[12] = PeParmList.getParameter(PeParameterDefs.PE_PAR_AUXILIARY_SPHERE_TYPE);
			return 5;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			return PeHznOrthographic.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_ORTHOGRAPHIC_AUXS,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null, null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}
}
