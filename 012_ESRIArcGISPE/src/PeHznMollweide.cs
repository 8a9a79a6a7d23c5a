/*
 * Gives the Mollweide projection its horizon and parameter-description routines through one
 * PeHorzListEntry. It uses a normal-cylindrical geographic hull and, for the projected hull, a
 * world outline from worldPointPolesSetup projected in place by PePrjMollweide.forward. pcsinfo
 * reports both poles with codes 1/1 and a vertical central meridian taken from parm[2].
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznMollweide
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43009, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);

        internal static PE.PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            /*
               Find the hull with strict geographic array seeking.
            */
            return PeHorizonGCSrtns.normalCylindrical(sph, parm);
        }

        internal static PE.PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            /*
               Build the hull (of a slightly reduced world rectangle) and
               then project it.
            */
            PeHorizon[] horizon = null;
            horizon = PeHorizonPCSrtns.worldPointPolesSetup(0.25, 0.0000000000022);
            // Zeroes parm[2] in the caller's array, the value pcsinfo reads as the central
            // meridian, before the outline is projected.
            parm[2] = 0.0;
            if (horizon != null)
                PePrjMollweide.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
            return (horizon);
        }

        internal static int defaults(PE.PeParameter[] parms)
        {
            parms[0] = PE.PeParmList.getParameter(100001);
            parms[1] = PE.PeParmList.getParameter(100002);
            parms[2] = PE.PeParmList.getParameter(100010);
            return (3);
        }

        internal static int pcsinfo(PE.PePCSInfo pcsinfo, PE.PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            pcsinfo.north_pole_location = 1;
            pcsinfo.north_pole_geometry = 1;
            pcsinfo.south_pole_location = 1;
            pcsinfo.south_pole_geometry = 1;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = true;
            pcsinfo.is_central_meridian_vertical = true;
            pcsinfo.central_meridian = parm[2] / ang;
            return (0);
        }

        /// <summary>
        /// Residual of 2x + sin 2x = args[0], which is zero at a root. For example, args[0] = π and
        /// x = π/2 give π + 0 − π = 0, while x = 0 gives −args[0].
        /// </summary>
        internal static double fun(double x, double[] args) 
        { 
          return 2.0 * x + Math.Sin(2.0 * x) - args[0]; 
        }
    }
}
