/*
 * Provides horizon callbacks for code 43018, whose forward routine is PePrjWinkelI.forward. The
 * GCS horizon is normalCylindrical. The PCS horizon builds a straight-line-pole world outline,
 * zeroes parm[2] and projects h[0] in place. defaults fills slots 0 to 3, and pcsinfo reports pole
 * geometry 2 and requests densification.
 */
namespace ESRI.ArcGIS.PE
{
internal class PeHznWinkelI
{
  internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
  {
    return PeHorizonGCSrtns.normalCylindrical(sph, parm);
  }
/*******************************************************************************/
  internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
  {
    PeHorizon[] h;
    h = PeHorizonPCSrtns.worldStraightLinePolesSetup(.25, .1, 89.0, 2.0e-13);
    // Overwrites the caller's parm[2], the slot pcsinfo reads as the central meridian.
    parm[2] = 0.0;
    if (h != null) PePrjWinkelI.forward (sph, parm, h[0].size, h[0].coord, null, null);
    return h;
  }
  /// <summary>
  /// Fills slots 0, 1, 2 and 3 and returns 4.
  /// </summary>
  internal static int defaults(PeParameter[] parms) { parms[0] =  PeParmList.getParameter(100001); parms[1] =  PeParmList.getParameter(100002); parms[2] =  PeParmList.getParameter(100010); parms[3] =  PeParmList.getParameter(100025); return 4; }/*******************************************************************************/
  internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
  {
    pcsinfo.north_pole_location  = 1;
    pcsinfo.north_pole_geometry  = 2;
    pcsinfo.south_pole_location  = 1;
    pcsinfo.south_pole_geometry  = 2;
    pcsinfo.is_horizon_convex_hull = true;
    pcsinfo.is_entire_world        = true;
    pcsinfo.is_densification_needed = true;
    pcsinfo.is_central_meridian_vertical = true;
    // Divides the central meridian by ang into the caller's angular unit.
    pcsinfo.central_meridian = parm[2] / ang;
    return (0);
  }
  internal static PeHorzListEntry vector = new PeHorzListEntry( 43018,
  				new PeHorizonFunction(horizonGCS),
  				new PeHorizonFunction(horizonPCS),
  				null,
  				null,
  				new PePCSDefaultsFunction(defaults),
  				new PePCSInfoFunction(pcsinfo));
}  /* End of class */  /* End of namespace */
}
