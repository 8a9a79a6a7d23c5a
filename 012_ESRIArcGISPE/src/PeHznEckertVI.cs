/*
 * Supplies the callbacks for projection code 43010. The geographic horizon is the normal
 * cylindrical outline. The projected horizon is a straight-line-poles world outline that is
 * projected forward in place.
 */
namespace ESRI.ArcGIS.PE
{
internal class PeHznEckertVI
{
    public PeHznEckertVI()
    {
    }
    internal static PeHorzListEntry vector = new PeHorzListEntry(43010,new PeHorizonFunction(horizonGCS),new PeHorizonFunction(horizonPCS),null,null,new PePCSDefaultsFunction(defaults),new PePCSInfoFunction(pcsinfo));
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
    {
        return PeHorizonGCSrtns.normalCylindrical(sph,parm);
    } // horizonGCS
    internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
    {
        PeHorizon[] retval = null;
        retval = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.1, 89.0, 2e-13);
        // This writes into the caller's array, so the zero persists after return even when setup
        // yields null.
        parm[2] = 0.0;
        if (retval != null)
        {
            // Only the first horizon's coordinates are projected, in place.
            PePrjEckertVI.forward(sph,parm,retval[0].size,retval[0].coord,null,null);
        } // if
        return retval;
    } // horizonPCS
    internal static int defaults(PeParameter[] parms)
    {
        parms[0] = PeParmList.getParameter(100001);
        parms[1] = PeParmList.getParameter(100002);
        parms[2] = PeParmList.getParameter(100010);
        // Returns the number of filled slots, so parms needs at least three.
        return 3;
    } // defaults
    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
    {
        // Delegates unchanged to the EckertI routine.
        return PeHznEckertI.pcsinfo(pcsinfo,projcs,sph,ang,parm);
    } // pcsinfo

}
} // namespace ESRI.ArcGIS.PE
