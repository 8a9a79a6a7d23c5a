/*
 * Gives the Hammer-Aitoff projection its horizon and parameter-description routines through one
 * PeHorzListEntry. The geographic horizon comes from the shared normal-cylindrical routine. The
 * projected horizon is a world outline from worldPointPolesSetup, run through
 * PePrjHammerAitoff.forward in place. defaults reports the three parameters used, and pcsinfo
 * reports fixed pole and meridian properties.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeHznHammerAitoff
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43044, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);

        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            /*
            Find the hull with strict geographic array seeking.
            */
            return PeHorizonGCSrtns.normalCylindrical(sph, parm);

        }

        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            /*
            Build the hull (of a slightly reduced world rectangle) and
            then project it.
            */
            PeHorizon[] horizon = null;
            horizon = PeHorizonPCSrtns.worldPointPolesSetup(0.25, 0.0000000000002);
            // Writes zero into parm[2], the value pcsinfo reads as the central meridian, in the
            // caller's own array before the outline is projected.
            parm[2] = 0.0;
            if (horizon != null)
                PePrjHammerAitoff.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
            return (horizon);

        }

        internal static int defaults(PeParameter[] parms)
        {

            parms[0] = (PeParmList.getParameter(100001));
            parms[1] = (PeParmList.getParameter(100002));
            parms[2] = (PeParmList.getParameter(100010));

            /* All parameters are requested */
            return (3);

        }

        internal static int pcsinfo
           (
           PePCSInfo pcsinfo,
           PeProjcs projcs,
           double[] sph,
           double ang,
           double[] parm
           )
        {
            pcsinfo.north_pole_location = 1;
            pcsinfo.north_pole_geometry = 1;
            pcsinfo.south_pole_location = 1;
            pcsinfo.south_pole_geometry = 1;

            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = true;
            pcsinfo.is_central_meridian_vertical = true;
            // Dividing by ang expresses the radian value in the caller's angular unit, e.g.
            // 0.5235988 / 0.0174533 = 30.
            pcsinfo.central_meridian = parm[2] / ang;
            return (0);

        }
    }
}
