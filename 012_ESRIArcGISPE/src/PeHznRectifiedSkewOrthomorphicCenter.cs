/*
 * Supplies the horizon, default-parameter and information callbacks for one projected coordinate
 * system type and registers them in a PeHorzListEntry under code 43054. The geographic horizon and
 * the info callback go straight to the Hotine routines. The projected horizon first sets parm[15]
 * to zero, builds the Hotine horizon, then runs the first horizon's points through
 * PePrjRectifiedSkewOrthomorphicCenter.forward.
 */
namespace ESRI.ArcGIS.PE
{
	class PeHznRectifiedSkewOrthomorphicCenter
	{
        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            return (PeHznHotineAzimuth.horizonGCS(sph, parm));
        }

        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;

            // This write lands in the caller's array, so parm[15] stays zero after the call
            // returns; it happens before PeHznHotine.horizonPCS reads parm.
            parm[15] = 0.0;
            horizon = PeHznHotine.horizonPCS(sph, parm);
            if (horizon != null)
                PePrjRectifiedSkewOrthomorphicCenter.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
            return (horizon);
        }

        internal static PeHorzListEntry vector = new PeHorzListEntry(
                                    43054,
                                    new PeHorizonFunction(horizonGCS),
                                    new PeHorizonFunction(horizonPCS),
                                    null, null,
                                    new PePCSDefaultsFunction(defaults),
                                    new PePCSInfoFunction(pcsinfo));

        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter(100001);
            parms[1] = PeParmList.getParameter(100002);
            parms[5] = PeParmList.getParameter(100003);
            parms[10] = PeParmList.getParameter(100012);
            parms[11] = PeParmList.getParameter(100022);
            parms[7] = PeParmList.getParameter(100004);
            parms[14] = PeParmList.getParameter(100039);
            // The returned 7 equals the number of slots filled above; slots not named here keep
            // whatever the caller put in them.
            return (7);
        }

        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
                                    double[] sph, double ang, double[] parm)
        {
            return (PeHznHotine.pcsinfo(pcsinfo, projcs, sph, ang, parm));
        }
    }
}
