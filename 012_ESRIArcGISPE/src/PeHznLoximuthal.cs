/*
 * Provides horizon callbacks for the projection registered under 43023, whose forward routine is
 * PePrjLoximuthal.forward. The GCS horizon is normalCylindrical. The PCS horizon sets up a
 * straight-line-pole world outline, zeroes parm[2] and projects h[0] in place. defaults fills
 * slots 0, 1, 2 and 6 and returns 4.
 */
namespace ESRI.ArcGIS.PE
{
internal class PeHznLoximuthal
{
/*******************************************************************************/
  internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
  {
    return PeHorizonGCSrtns.normalCylindrical(sph, parm);
  }
  internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
  {
    PeHorizon[] h;

    // Uses setup arguments .25, .01, 85.0 and 2.0e-13, which differ from the other
    // straight-line-pole projections.
    h = PeHorizonPCSrtns.worldStraightLinePolesSetup(.25, .01, 85.0, 2.0e-13);
    // Overwrites the caller's parm[2], which pcsinfo reads as the central meridian.
    parm[2] = 0.0;
    if (h != null) PePrjLoximuthal.forward (sph, parm, h[0].size, h[0].coord, null, null);
    return h;
  }
/*******************************************************************************/
  internal static int defaults(PeParameter[] parms) { parms[0] =  PeParmList.getParameter(100001); parms[1] =  PeParmList.getParameter(100002); parms[2] =  PeParmList.getParameter(100010); parms[6] =  PeParmList.getParameter(100020); return 4; }/*******************************************************************************/
  internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
  {
/* since this is a symmetric projection it doesn't matter which pole
   is "north" and "south".  I choose the pole where the central
   meridian is a vertical line
*/
    pcsinfo.north_pole_location  = 1;
    // Both poles get geometry 1 here, and is_densification_needed is left untouched.
    pcsinfo.north_pole_geometry  = 1;
    pcsinfo.south_pole_location  = 1;
    pcsinfo.south_pole_geometry  = 1;
    pcsinfo.is_horizon_convex_hull = true;
    pcsinfo.is_entire_world        = true;
    pcsinfo.is_central_meridian_vertical = true;
    // The central meridian is divided by ang into the caller's angular unit.
    pcsinfo.central_meridian = parm[2] / ang;
    return (0);
  }
  internal static PeHorzListEntry vector = new PeHorzListEntry( 43023,
  				new PeHorizonFunction(horizonGCS),
  				new PeHorizonFunction(horizonPCS),
  				null,
  				null,
  				new PePCSDefaultsFunction(defaults),
  				new PePCSInfoFunction(pcsinfo));
}  /* End of class */  /* End of namespace */
}
