/*
 * Wraps the Hotine azimuth horizon routines for the projection registered under 43036 in vector.
 * horizonGCS and pcsinfo delegate directly. horizonPCS clears parm[15] in the caller's array,
 * builds the outline with PeHznHotine.horizonPCS and projects h[0] with this projection's forward
 * routine. defaults fills six slots: 0, 1, 5, 7, 10 and 11.
 */
namespace ESRI.ArcGIS.PE
{
internal class PeHznHotineObliqueMercatorAzimuthNaturalOrigin
{
/*******************************************************************************/
  internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
  {
    return PeHznHotineAzimuth.horizonGCS(sph, parm);
  }
/*******************************************************************************/
  internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
  {
    PeHorizon[] h;
    // Clears parm[15] before the shared outline is built, so that value affects both the setup and
    // the forward call.
    parm[15] = 0.0;
    h = PeHznHotine.horizonPCS(sph, parm);
    // A null outline is returned without projecting.
    if (h != null) PePrjHotineObliqueMercatorAzimuthNaturalOrigin.forward (sph, parm, h[0].size, h[0].coord, null, null);
    return h;
  }
/*******************************************************************************/
  internal static int defaults(PeParameter[] parms) { parms[0] =  PeParmList.getParameter(100001); parms[1] =  PeParmList.getParameter(100002); parms[5] =  PeParmList.getParameter(100003); parms[10] =  PeParmList.getParameter(100012); parms[11] =  PeParmList.getParameter(100022); parms[7] =  PeParmList.getParameter(100004); return 6; }/*******************************************************************************/
  internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
  {
    return PeHznHotine.pcsinfo(pcsinfo, projcs, sph, ang, parm);
  }
  /// <summary>
  /// Binds the callbacks to code 43036; both optional slots are null.
  /// </summary>
  internal static PeHorzListEntry vector = new PeHorzListEntry( 43036,
  				new PeHorizonFunction(horizonGCS),
  				new PeHorizonFunction(horizonPCS),
  				null,
  				null,
  				new PePCSDefaultsFunction(defaults),
  				new PePCSInfoFunction(pcsinfo));
}  /* End of class */  /* End of namespace */
}
