namespace ESRI.ArcGIS.PE
{
/* PeHznHotineObliqueMercatorTwoPointNaturalOrigin.cs
   this file defines the following class:
   PeHznHotineObliqueMercatorTwoPointNaturalOrigin
 */

/* PeHznHotineObliqueMercatorTwoPointNaturalOrigin class
   to join projcs & geogcs
 */
internal class PeHznHotineObliqueMercatorTwoPointNaturalOrigin
{
	/* PeHorizon[] horizonGCS(sph, parm)
	   Horizon joining function
	 */
	internal static PeHorizon[] horizonGCS(
		double[] sph,
		double[] parm)
	{
		// The geographic horizon is the shared two-point Hotine one.
		return PeHznHotineTwoPoint.horizonGCS(sph,parm);
	}
	
		internal static PeHorizon[]
    horizonPCS(double[] sph, double[] parm)
    {
      PeHorizon[] hrzs = null;

    	// This writes 1 into parm[15] of the caller's array before the shared Hotine horizon is
    	// built, and it stays set after return.
    	parm[15]= 1;
      hrzs = PeHznHotine.horizonPCS(sph, parm);

      // The horizon comes back in geographic coordinates. Only its first region is projected in
      // place, and passing null constants makes forward() compute its own.
      if (hrzs != null)
      {
        /* One region */
        PePrjHotineObliqueMercatorTwoPointNaturalOrigin.forward(
					sph, parm,
          hrzs[0].size, hrzs[0].coord, null, null);
      }

      return hrzs;
    } 


/* int defaults(parms)
   returns default parameter list for hotine.
 */
    internal static int
    defaults(PeParameter[] parms) 
    {
	// Slots are filled out of order, and 2, 6, 7 and 10 stay as the caller left them; 8 is the
	// count filled.
	parms[0] = PeParmList.getParameter(100001);
	parms[1] = PeParmList.getParameter(100002);
	parms[5] = PeParmList.getParameter(100003);
	parms[8] = PeParmList.getParameter(100013);
	parms[9] = PeParmList.getParameter(100014);
	parms[3] = PeParmList.getParameter(100023);
	parms[4] = PeParmList.getParameter(100024);
	parms[11] = PeParmList.getParameter(100022);
	return 8;
}

/* Pe_ROP_FULL Pe_RETURN_CODE pcsinfo(pcsinfo, geogcs, sph, ang, parm)
   Fills in the PePCSinfo object 'pcsinfo' with the geographic parameters
   specific to the horizon class.
 */
internal static int
pcsinfo(PePCSInfo pcsinfo,
PeProjcs projcs,
double[] sph,
double ang,
double[] parm)
{
	return PeHznHotine.pcsinfo(pcsinfo, projcs, sph, ang, parm);
}

/* static PeHorzListEntry vector
   Defines the two point natural origin hotine object
 */
internal static PeHorzListEntry vector = new PeHorzListEntry(
	43025,
	new PeHorizonFunction(horizonGCS),
	new PeHorizonFunction(horizonPCS),
	null,
	null,
	new PePCSDefaultsFunction(defaults),
	new PePCSInfoFunction(pcsinfo));

} // End PeHznHotineObliqueMercatorTwoPointNaturalOrigin
}
