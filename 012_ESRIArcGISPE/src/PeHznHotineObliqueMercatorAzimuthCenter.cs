/*
 * Registers horizon routines under entry 43037. The geographic horizon and the PCS info come
 * straight from other horizon classes. The projected horizon reuses the shared Hotine builder and
 * then projects its ring with this projection's forward routine, and defaults fills the parameter
 * slots this projection uses.
 */
namespace ESRI.ArcGIS.PE
{
  /// <summary>
  /// Purpose: Calculate the horizon of the HotineObliqueMercatorAzimuthCenter projection
  /// </summary>
  internal class PeHznHotineObliqueMercatorAzimuthCenter
  {
	  // ******* External datamembers ********
	  internal static PeHorzListEntry vector = new PeHorzListEntry(43037,
		  new PeHorizonFunction(horizonGCS),
		  new PeHorizonFunction(horizonPCS), // horizon of projection
		  null,
		  null,
		  new PePCSDefaultsFunction(defaults),
		  new PePCSInfoFunction(pcsinfo));


    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
    {
	    return PeHznHotineAzimuth.horizonGCS(sph, parm);
    }

    internal static PeHorizon[] horizonPCS( double[] sph, double[] parm)
    {
	    PeHorizon[] phor = null;

      // Writes 0 into parm[15] of the caller's array before the shared Hotine builder is called,
      // so the change is still visible to the caller afterwards.
      parm[15] = 0.0;
      phor = PeHznHotine.horizonPCS(sph, parm);

      // Only the first horizon is projected, in place, over its size points; a null result from
      // the builder is returned unchanged.
      if(phor != null ) 
          PePrjHotineObliqueMercatorAzimuthCenter.forward(sph, parm, phor[0].size, phor[0].coord, null, null);
      

		  return phor;
    }

    internal static int defaults(PeParameter[] parms)
    {
      parms[0] = PeParmList.getParameter(100001);
      parms[1] = PeParmList.getParameter(100002);
      parms[5] = PeParmList.getParameter(100003);
      parms[10] = PeParmList.getParameter(100012);
      parms[11] = PeParmList.getParameter(100022);
      parms[7] = PeParmList.getParameter(100004);
      // Returns six, the count of slots filled, although the filled slots are not contiguous.
      return 6;
    }

    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
    {
      return PeHznHotine.pcsinfo(pcsinfo, projcs, sph, ang, parm);
    } // end pcsinfo
  } // end PeHznHotineObliqueMercatorAzimuthCenter
} // end namespace
