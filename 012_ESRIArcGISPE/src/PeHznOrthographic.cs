/*
 * Gives the Orthographic projection its horizon and PCS-description routines through one
 * PeHorzListEntry. Both horizons are spherical circles around the center (parm[10], parm[11]). The
 * geographic circle is returned as built, and the projected one is run through
 * PePrjOrthographic.forward in place. pcsinfo flags pole visibility from the center latitude and
 * always reports a vertical central meridian at parm[10].
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznOrthographic
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43041, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);

        /*
        ** $Function:  PeHznOrthographic.horizonGCS
        **
        ** $Synopsis:  Determine the horizon of this projection in Geographic
        **             coordinates.
        **/
        internal static PE.PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double a = sph[0];
            double clon = parm[10];
            double plat = parm[11];
            double lat;

            // lat is the circle's arc radius for circleSetup. A nonzero center latitude below
            // π/360 reduces it by |plat| plus 0.00006. Otherwise, including when plat is exactly
            // 0, the fixed value is used.
            if (PE.PeMacros.PE_ABS(plat) < (Math.PI / 360.0) && plat != 0.0)
                lat = Math.PI / 2.0 - PE.PeMacros.PE_ABS(plat) - 5.9999999999999995e-05;
            else
                lat = 1.5707363267948966;

            // Eccentricity 0.0 builds the circle on a sphere of radius sph[0].
            horizon = PE.PeHorizonGCSrtns.circleSetup(a, 0.0, clon, plat, lat, 0.1);
            return (horizon);
        }

        /*
        ** $Function:  PeHznOrthographic.horizonPCS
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
            // A fixed radius slightly above the geographic one, independent of the center.
            double lat = 1.5707763267948966;

            // Built in geographic terms, then overwritten in place by PePrjOrthographic.forward;
            // its returned count is not checked.
            horizon = PE.PeHorizonPCSrtns.circleSetup(a, 0.0, clon, plat, lat, 0.1);

            /* Adjust horizon */
            if (horizon != null)
                PePrjOrthographic.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);

            return (horizon);
        }

        /*
        ** $Function:  PeHznOrthographic.pcsdefaults
        **
        ** $Synopsis:  Fill in the projection parameters that are pertinent to
        **             the PCS.
        **/
        internal static int defaults(PE.PeParameter[] parms)
        {
            // Fills slots 0, 1, 10 and 11 and returns 4. Slots 10 and 11 hold the center that the
            // horizon routines read.
            parms[0] = PE.PeParmList.getParameter(100001);
            parms[1] = PE.PeParmList.getParameter(100002);
            parms[10] = PE.PeParmList.getParameter(100012);
            parms[11] = PE.PeParmList.getParameter(100022);
            return (4);
        }

        /*
        ** $Function:  PeHznOrthographic.pcsinfo
        **
        ** $Synopsis:  Fill in the PCS info structure with the information
        **             that is specific to this projection.
        **/
        internal static int pcsinfo(PE.PePCSInfo pcsinfo, PE.PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            double plat = parm[11];
            int TestPole, TestHemi;
            double zero_da = 19.999999999999998e-6;

            pcsinfo.is_horizon_edge_duplicated = false;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = false;

            // Below zero_da (about 0.00002 rad) no pole is flagged. At zero_da within PE_EQ, the
            // pole on the center's side gets 1/1, and past it 2/1, e.g. plat = −0.8 gives south
            // 2/1 and north 0/0.
            if (PE.PeMacros.PE_ABS(plat) < zero_da)
            {
                pcsinfo.north_pole_location = 0;
                pcsinfo.north_pole_geometry = 0;
                pcsinfo.south_pole_location = 0;
                pcsinfo.south_pole_geometry = 0;
            }
            else if (PE.PeMacros.PE_EQ(PE.PeMacros.PE_ABS(plat), zero_da))
            {
                if (plat > 0.0)
                {
                    // TestPole and TestHemi only carry the codes into the fields of the pole on
                    // the center's side.
                    TestPole = 1;
                    TestHemi = 1;
                    pcsinfo.north_pole_location = TestPole;
                    pcsinfo.north_pole_geometry = TestHemi;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                }
                else
                {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    TestPole = 1;
                    TestHemi = 1;
                    pcsinfo.south_pole_location = TestPole;
                    pcsinfo.south_pole_geometry = TestHemi;
                }
            }
            else
            {
                if (plat > 0.0)
                {
                    TestPole = 2;
                    TestHemi = 1;
                    pcsinfo.north_pole_location = TestPole;
                    pcsinfo.north_pole_geometry = TestHemi;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                }
                else
                {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    TestPole = 2;
                    TestHemi = 1;
                    pcsinfo.south_pole_location = TestPole;
                    pcsinfo.south_pole_geometry = TestHemi;
                }
            }

            pcsinfo.is_central_meridian_vertical = true;
            // Unlike the Local projection, there is no polar or azimuth case here: the meridian is
            // always parm[10] in ang units.
            pcsinfo.central_meridian = parm[10] / ang;

            return (0);
        }
    }
}
