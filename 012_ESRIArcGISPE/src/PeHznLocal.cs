/*
 * Gives the Local projection its horizon and PCS-description routines through one PeHorzListEntry.
 * Both horizons are circles around the center longitude parm[10] and latitude parm[11]. The
 * geographic circle is returned as built, while the projected one is passed through
 * PePrjLocal.forward in place. pcsinfo derives pole codes and the central meridian from the same
 * center and from the azimuth in parm[7].
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznLocal
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43058, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);

        /*
        ** $Function:  PeHznLocal.horizonGCS
        **
        ** $Synopsis:  Determine the horizon of this projection in Geographic
        **             coordinates.
        **/
        internal static PE.PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double sphereA = sph[0];
            double clon = parm[10];
            double plat = parm[11];
            double lat;

            // lat is passed to circleSetup as the circle's arc radius, not as a latitude. A
            // nonzero center latitude under π/360 shrinks it by |plat|, e.g. plat = 0.005 gives
            // 1.5707963 − 0.005 − 0.00006 ≈ 1.5657363. A plat of exactly 0, or a larger one, takes
            // the fixed value.
            if (PE.PeMacros.PE_ABS(plat) < (Math.PI / 360.0) && plat != 0.0)
                lat = Math.PI / 2.0 - PE.PeMacros.PE_ABS(plat) - 5.9999999999999995e-05;
            else
                lat = 1.5707363267948966;

            // Eccentricity is passed as 0.0, so the circle is built on a sphere of radius sph[0]
            // even when sph[1] is nonzero.
            horizon = PE.PeHorizonGCSrtns.circleSetup(sphereA, 0.0, clon, plat, lat, 0.1);
            return (horizon);
        }

        /*
        ** $Function:  PeHznLocal.horizonPCS
        **
        ** $Synopsis:  Determine the horizon of this projection in Projected
        **             coordinates.
        **/
        internal static PE.PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double sphereA = sph[0];
            double clon = parm[10];
            double plat = parm[11];
            // A fixed radius slightly larger than the geographic one, with no adjustment for the
            // center latitude.
            double lat = 1.5707763267948966;

            // The circle is built in geographic terms and then overwritten in place by
            // PePrjLocal.forward, whose returned count is ignored, so horizonPCS yields projected
            // coordinates.
            horizon = PE.PeHorizonPCSrtns.circleSetup(sphereA, 0.0, clon, plat, lat, 0.1);

            /* Adjust horizon */
            if (horizon != null)
                PePrjLocal.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);

            return (horizon);
        }

        /*
        ** $Function:  PeHznLocal.pcsdefaults
        **
        ** $Synopsis:  Fill in the projection parameters that are pertinent to
        **             the PCS.
        **/
        internal static int defaults(PE.PeParameter[] parms)
        {
            // Fills six slots out of order (0, 1, 5, 10, 11 and 7) and returns that count. Slots
            // 10 and 11 are the center read by the horizon routines, and slot 7 is the azimuth
            // read by pcsinfo.
            parms[0] = PE.PeParmList.getParameter(100001);
            parms[1] = PE.PeParmList.getParameter(100002);
            parms[5] = PE.PeParmList.getParameter(100003);
            parms[10] = PE.PeParmList.getParameter(100012);
            parms[11] = PE.PeParmList.getParameter(100022);
            parms[7] = PE.PeParmList.getParameter(100004);
            return (6);
        }

        /*
        ** $Function:  PeHznLocal.pcsinfo
        **
        ** $Synopsis:  Fill in the PCS info structure with the information
        **             that is specific to this projection.
        **/
        internal static int pcsinfo(PE.PePCSInfo pcsinfo, PE.PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            double plat = parm[11];
            double azim;
            double zero_da = 1.9999999999999998e-05;

            pcsinfo.is_horizon_edge_duplicated = false;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = false;

            // Pole codes follow from the center latitude. Below zero_da, neither pole is flagged.
            // Equal to zero_da within PE_EQ gives codes 1/1 for the pole on the center's side.
            // Beyond it gives 2/1 on that side, e.g. plat = 0.5 sets north 2/1 and south 0/0.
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
                    pcsinfo.north_pole_location = 1;
                    pcsinfo.north_pole_geometry = 1;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                }
                else
                {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    pcsinfo.south_pole_location = 1;
                    pcsinfo.south_pole_geometry = 1;
                }
            }
            else
            {
                if (plat > 0.0)
                {
                    pcsinfo.north_pole_location = 2;
                    pcsinfo.north_pole_geometry = 1;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                }
                else
                {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    pcsinfo.south_pole_location = 2;
                    pcsinfo.south_pole_geometry = 1;
                }
            }

            /* Check for polar cases before computing central meridian latitudes */
            plat = parm[11];
            azim = PE.PeMath.delta(parm[7]);
            // The central meridian counts as vertical when the projection is centered on a pole,
            // or when the azimuth is zero or ±π.
            if (PE.PeMacros.PE_EQ(PE.PeMacros.PE_ABS(plat), Math.PI / 2.0))
                pcsinfo.is_central_meridian_vertical = true;
            else if (PE.PeMacros.PE_ZERO(azim) || PE.PeMacros.PE_EQ(PE.PeMacros.PE_ABS(azim), Math.PI))
                pcsinfo.is_central_meridian_vertical = true;
            else
                pcsinfo.is_central_meridian_vertical = false;

            /* Compute latitude coordinates of the central meridian */
            plat = parm[11];
            azim = PE.PeMath.delta(parm[7]);
            // At a pole, the central meridian comes from the azimuth: azim / ang in the south and
            // delta(π − azim) / ang in the north. Elsewhere it is simply the center longitude
            // parm[10] / ang.
            if (PE.PeMacros.PE_EQ(PE.PeMacros.PE_ABS(plat), Math.PI / 2.0))
            {
                /* Handle polar cases here */
                pcsinfo.central_meridian = plat < 0.0 ? (azim / ang) : (PE.PeMath.delta(Math.PI - azim) / ang);
            }
            else
            {
                pcsinfo.central_meridian = (parm[10] / ang);
            }


            return (0);
        }
    }
}
