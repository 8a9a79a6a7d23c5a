using System;
using System.Linq;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznCylindricalEqualArea
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43034, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);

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
               Build the hull from a slightly reduced world rectangle.
               Some projections build it from maximum extent values, which
               results in the inversion of the world (with the poles being the
               furthest points instead of the rect corners). ESRI software treats
               them the same, particularly when getting its world extension `box'.
            */
            PeHorizon[] horizon = null;
            double a = sph[0];
            double e2 = sph[1];
            double phit = parm[3];
            double k0;
            double ra;
            double x, y;

            // A standard parallel at ±π/2 makes cos(phit) zero, so x would be zero and y would
            // divide by zero. No horizon is returned in that case.
            if (PeMacros.PE_EQ(PeMacros.PE_ABS(phit), Math.PI / 2.0))
                return (horizon);
            if (PeMacros.PE_SPHERE(e2))
            {
                // x and y are the half-width and half-height of the world rectangle. For example,
                // phit = 0 gives x = πa and y = a, while phit = π/3 gives x = πa/2 and y = 2a.
                x = a * Math.Cos(phit) * Math.PI;
                y = a / Math.Cos(phit);
            }
            else
            {
                k0 = Math.Cos(phit) / PeMath.w(e2, phit);
                ra = PeMath.auth_r(a, e2);
                x = a * k0 * Math.PI;
                y = ra * (ra / a) / k0;
            }
            horizon = new PeHorizon[1];
            if (horizon != null)
            {
                horizon[0] = new PeHorizon();

                horizon[0].nump = 1;
                horizon[0].kind = 0;
                horizon[0].inclusive = 1;
                horizon[0].replicate = 0;

                // The two vertices hold opposite corners rather than forming a ring.
                horizon[0].size = 2;               /* number of vertices */
                horizon[0].coord = new double[horizon[0].size, 2];
                if (horizon[0].coord != null)
                {

                    /* >>> Fill in the vertices of the horizon <<< */
                    horizon[0].coord[0, 0] = -x + 0.000001;     // LL
                    horizon[0].coord[0, 1] = -y;

                    horizon[0].coord[1, 0] = x;     // UR
                    horizon[0].coord[1, 1] = y - 0.000001;
                }
                else
                {
                    horizon = null;
                }
            }

            return (horizon);
        }

        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = (PeParmList.getParameter(100001));
            parms[1] = (PeParmList.getParameter(100002));
            parms[2] = (PeParmList.getParameter(100010));
            parms[3] = (PeParmList.getParameter(100025));
            return (4);
        }

        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            pcsinfo.north_pole_location = 1;
            // Pole geometry is 2 here, and the rectangle is marked pannable.
            pcsinfo.north_pole_geometry = 2;
            pcsinfo.south_pole_location = 1;
            pcsinfo.south_pole_geometry = 2;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = true;
            pcsinfo.is_central_meridian_vertical = true;
            pcsinfo.is_pannable_rectangle = true;
            pcsinfo.central_meridian = parm[2] / ang;
            return (0);
        }
    }
}
