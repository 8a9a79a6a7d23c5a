using System;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznIGACPlanoCartesiano
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43064, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);

        /*
        ** $Function:  PeHznIGACPlanoCartesiano.horizonGCS
        **
        ** $Synopsis:  Determine the horizon of this projection in Geographic
        **             coordinates.
        **/
        internal static PE.PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double a = sph[0];
            double e2 = sph[1];
            double clon = parm[10];
            double plat = parm[11];
            // Both horizons use the same 5 degree radius and 0.1 degree margin, so keep them
            // matched.
            double arc_radius = PE.PeMacros.PE_DEG_TO_RAD(5.0);  /*** 5.0 degree arc rad ***/
            double zero_da = PE.PeMacros.PE_DEG_TO_RAD(0.1);   /*** 0.1 degree arc rad ***/
            double max_rad;
            double plat_amt;

            plat_amt = PE.PeMacros.PE_ABS(plat);
            max_rad = Math.PI / 2.0 - (arc_radius + zero_da);
            // Near a pole the radius shrinks so that the circle stops 0.1 degree short of the
            // pole. max_rad is 84.9 degrees, so plat = 87 gives a radius of 2.9 degrees and an
            // edge at 89.9.
            if (plat_amt >= max_rad)
                arc_radius -= plat_amt - max_rad;   /* Adjust to limit polar singularities */

            // At |plat| of 89.8 degrees or more the radius is no larger than the margin, and null
            // is returned.
            if (arc_radius > zero_da)
                horizon = PE.PeHorizonGCSrtns.circleSetup(a, e2, clon, plat, arc_radius, 0.25);

            return (horizon);
        }

        /*
        ** $Function:  PeHznIGACPlanoCartesiano.horizonPCS
        **
        ** $Synopsis:  Determine the horizon of this projection in Projected
        **             coordinates.
        **/
        internal static PE.PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double a = sph[0];
            double clon = parm[10];
            double plat = parm[11];
            double arc_radius = PE.PeMacros.PE_DEG_TO_RAD(5.0);  /*** 5.0 degree arc rad ***/
            double zero_da = PE.PeMacros.PE_DEG_TO_RAD(0.1);   /*** 0.1 degree arc rad ***/
            double max_rad;
            int num;

            double plat_amt = PE.PeMacros.PE_ABS(plat);
            max_rad = Math.PI / 2.0 - (arc_radius + zero_da);
            if (plat_amt >= max_rad)
                arc_radius -= plat_amt - max_rad;   /* Adjust to limit polar singularities */

            if (arc_radius > zero_da)
            {
                horizon = PE.PeHorizonPCSrtns.circleSetup(a, 0.0, clon, plat, arc_radius, 0.25);

                /* Adjust horizon */
                if (horizon != null)
                {
                    // The circle is projected in place. Only a zero count discards the horizon; a
                    // partial count keeps it.
                    num = PePrjIGACPlanoCartesiano.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
                    if (num == 0)
                    {
                        PE.PeHorizon.Delete(horizon);
                        horizon = null;
                    }
                }
            }

            return (horizon);
        }

        /*
        ** $Function:  PeHznIGACPlanoCartesiano.defaults
        **
        ** $Synopsis:  Fill in the projection parameters that are pertinent to
        **             the PCS.
        **/
        internal static int defaults(PE.PeParameter[] parms)
        {
            parms[0] = PE.PeParmList.getParameter(100001);
            parms[1] = PE.PeParmList.getParameter(100002);
            parms[5] = PE.PeParmList.getParameter(100003);
            parms[10] = PE.PeParmList.getParameter(100012);
            parms[11] = PE.PeParmList.getParameter(100022);
            parms[15] = PE.PeParmList.getParameter(100005);
            return (6);
        }

        /*
        ** $Function:  PeHznIGACPlanoCartesiano.pcsinfo
        **
        ** $Synopsis:  Fill in the PCS info structure with the information
        **             that is specific to this projection.
        **/
        internal static int pcsinfo(PE.PePCSInfo pcsinfo, PE.PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            // No pole is reported within this horizon.
            pcsinfo.north_pole_location = 0;
            pcsinfo.north_pole_geometry = 0;
            pcsinfo.south_pole_location = 0;
            pcsinfo.south_pole_geometry = 0;
            pcsinfo.is_central_meridian_vertical = true;
            pcsinfo.central_meridian = parm[10] / ang;

            return (0);
        }
    }
}
