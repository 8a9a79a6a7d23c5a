namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Horizons of the two-point Hotine projection with the origin at the centre: the shared
	/// two-point Hotine horizon, projected with the centre variant.
	/// </summary>
	internal class PeHznHotineObliqueMercatorTwoPointCenter
	{
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHznHotineTwoPoint.horizonGCS(sph, parm);
		}

		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			parm[15] = 1;
			PeHorizon[] hrzs = PeHznHotine.horizonPCS(sph, parm);
			if (hrzs != null)
				PePrjHotineObliqueMercatorTwoPointCenter.forward(sph, parm, hrzs[0].size, hrzs[0].coord, null, null);
			return hrzs;
		}

		internal static int defaults(PeParameter[] parms)
		{
			return PeHznHotineObliqueMercatorTwoPointNaturalOrigin.defaults(parms);
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			return PeHznHotine.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry(
			PeProjectionDefs.PE_PRJ_HOTINE_TWO_POINT_CENTER,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null, null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}
}
