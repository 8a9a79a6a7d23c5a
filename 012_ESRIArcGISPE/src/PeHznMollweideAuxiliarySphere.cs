/*
 * Provides horizon callbacks for code 43109, whose forward routine is
 * PePrjMollweideAuxiliarySphere.forward. The PCS horizon uses a point-pole world outline, zeroes
 * parm[2] and projects h[0] in place. pcsinfo reuses PeHznMollweide's, and defaults fills slots 0,
 * 1, 2 and 12.
 */
namespace ESRI.ArcGIS.PE
{
internal class PeHznMollweideAuxiliarySphere
{
  internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
  {
    return PeHorizonGCSrtns.normalCylindrical(sph, parm);
  }
/*******************************************************************************/
  internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
  {
    PeHorizon[] h;
    // Point poles are set up with .25 and 2.2e-12, unlike the straight-line setups.
    h = PeHorizonPCSrtns.worldPointPolesSetup(.25, 2.2e-12);
    // parm[2] is zeroed in the caller's array before projecting.
    parm[2] = 0.0;
    if (h != null) PePrjMollweideAuxiliarySphere.forward (sph, parm, h[0].size, h[0].coord, null, null);
    return h;
  }
  /// <summary>
  /// Fills four slots, including 12, and returns 4.
  /// </summary>
  internal static int defaults(PeParameter[] parms) { parms[0] =  PeParmList.getParameter(100001); parms[1] =  PeParmList.getParameter(100002); parms[2] =  PeParmList.getParameter(100010); parms[12] =  PeParmList.getParameter(100035); return 4; }/*******************************************************************************/
  internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
  {
    return PeHznMollweide.pcsinfo(pcsinfo, projcs, sph, ang, parm);
  }
  internal static PeHorzListEntry vector = new PeHorzListEntry( 43109,
  				new PeHorizonFunction(horizonGCS),
  				new PeHorizonFunction(horizonPCS),
  				null,
  				null,
  				new PePCSDefaultsFunction(defaults),
  				new PePCSInfoFunction(pcsinfo));
}  /* End of class */  /* End of namespace */
}
