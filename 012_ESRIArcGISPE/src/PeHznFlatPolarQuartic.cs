/*
 * Supplies the horizon and info callbacks registered under 43045 in vector, the projection whose
 * forward routine is PePrjFlatPolarQuartic.forward. The GCS horizon delegates to
 * normalCylindrical. The PCS horizon builds a world outline with straight-line poles and projects
 * its points in place. defaults fills parameter slots 0 to 2, and pcsinfo reports the pole shape
 * and the central meridian.
 */
namespace ESRI.ArcGIS.PE
{
internal class PeHznFlatPolarQuartic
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
    // Writes 0 into the caller's parm[2], the slot pcsinfo reads as the central meridian, before
    // projecting.
    parm[2] = 0.0;
    // Only h[0] is projected, and a null setup result is returned unchanged.
    if (h != null) PePrjFlatPolarQuartic.forward (sph, parm, h[0].size, h[0].coord, null, null);
    return h;
  }
  /// <summary>
  /// Fills slots 0, 1 and 2 and returns 3, the number filled.
  /// </summary>
  internal static int defaults(PeParameter[] parms) { parms[0] =  PeParmList.getParameter(100001); parms[1] =  PeParmList.getParameter(100002); parms[2] =  PeParmList.getParameter(100010); return 3; }/*******************************************************************************/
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
    // Divides by ang to report the central meridian in the caller's angular unit.
    pcsinfo.central_meridian = parm[2] / ang;
    return (0);
  }
  internal static PeHorzListEntry vector = new PeHorzListEntry( 43045,
  				new PeHorizonFunction(horizonGCS),
  				new PeHorizonFunction(horizonPCS),
  				null,
  				null,
  				new PePCSDefaultsFunction(defaults),
  				new PePCSInfoFunction(pcsinfo));
}  /* End of class */  /* End of namespace */
}
