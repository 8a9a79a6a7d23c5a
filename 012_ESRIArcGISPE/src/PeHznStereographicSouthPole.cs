/*
 * Gives the south-polar stereographic projection its horizon and PCS-description routines through
 * one PeHorzListEntry. Both horizon routines compute the same factor rho from the latitude in
 * parm[3] and turn it into an angular radius endLat, capped at π − π/180. horizonGCS hands that
 * radius to circleSetup as a circle about the south pole. horizonPCS converts it to a planar
 * radius and lays out a closed 1441-vertex circle centered on (0, 0) directly.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznStereographicSouthPole
    {
        internal static PE.PeHorzListEntry vector = new PE.PeHorzListEntry(43051, horizonGCS, horizonPCS, null, null, defaults, pcsinfo);


        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double sphereA = sph[0];
            double sphereSqE = sph[1];
            double cmer = parm[2];
            double plat = parm[3];
            double startLat = -Math.PI / 2.0;
            double tolerance = Math.PI / 180.0;
            double rho, ecc, sinPlat, c;
            double endLat;

            // On a sphere, rho = (1 + cos|−π/2 − plat|) / 2, e.g. plat = −π/2 gives 1 and plat = 0
            // gives 0.5. The ellipsoid branch uses sin(plat) and the eccentricity instead.
            if (PE.PeMacros.PE_SPHERE(sphereSqE))
                rho = 0.5 * (1.0 + Math.Cos(PE.PeMacros.PE_ABS(startLat - plat)));
            else
            {
                ecc = Math.Sqrt(sphereSqE);
                c = Math.Sqrt(Math.Pow((1.0 + ecc), (1.0 + ecc)) * Math.Pow((1.0 - ecc), (1.0 - ecc)));
                sinPlat = Math.Sin(plat);
                rho = 0.5 * (1.0 - sinPlat) * c * Math.Sqrt(Math.Pow((1.0 + ecc * sinPlat) / (1.0 - ecc * sinPlat), ecc) / (1.0 - sphereSqE * sinPlat * sinPlat));
            }
            // Worked values: rho = 1 gives endLat = π − π/4 ≈ 2.356, and rho = 0.5 gives ≈ 2.749.
            // Anything above π − π/180 ≈ 3.124 is clamped there.
            endLat = Math.PI - Math.PI / 4.0 * rho;
            double maxEndLat = Math.PI - tolerance;
            endLat = endLat > maxEndLat ? maxEndLat : endLat;

            // The circle is centered on longitude cmer and latitude −π/2, with endLat as its arc
            // radius.
            horizon = PeHorizonGCSrtns.circleSetup(sphereA, sphereSqE, cmer, startLat, endLat, 0.25);
            return (horizon);
        }



        internal static PeHorizon[] horizonPCS
           (
           double[] sph,
           double[] parm
           )
        {
            PeHorizon[] horizon = null;
            double sphereA = sph[0];
            double sphereSqE = sph[1];
            _ = parm[2];
            double plat = parm[3];
            double tolerance = Math.PI / 180.0;
            double rho, ecc, sinPlat;
            double c = 0.0;
            double endLat, oneofLon;
            double azimuthTolerance;
            double y = 0.0;
            double tll1, tll2;
            int num_vert;
            int i;

            if (PE.PeMacros.PE_SPHERE(sphereSqE))
                rho = 0.5 * (1.0 + Math.Cos(PE.PeMacros.PE_ABS(-Math.PI / 2.0 - plat)));
            else
            {
                ecc = Math.Sqrt(sphereSqE);
                c = Math.Sqrt(Math.Pow((1.0 + ecc), (1.0 + ecc)) * Math.Pow((1.0 - ecc), (1.0 - ecc)));
                sinPlat = Math.Sin(plat);
                rho = 0.5 * (1.0 - sinPlat) * c * Math.Sqrt(Math.Pow((1.0 + ecc * sinPlat) / (1.0 - ecc * sinPlat), ecc)
                    / (1.0 - sphereSqE * sinPlat * sinPlat));
            }
            endLat = Math.PI - Math.PI / 4.0 * rho;
            double maxEndLat = Math.PI - tolerance;
            endLat = endLat > maxEndLat ? maxEndLat : endLat;

            // Turns the angular radius into a planar one. On the sphere with rho = 1 and endLat =
            // 3π/4, y = 2a · tan(3π/8) ≈ 4.828a. The ellipsoid branch first maps the colatitude
            // through phi_to_chi and then divides by c.
            if (PE.PeMacros.PE_SPHERE(sphereSqE))
                y = 2.0 * sphereA * rho * Math.Tan(endLat / 2.0);
            else
            {
                endLat = Math.PI / 2.0 - PE.PeMath.phi_to_chi(sphereSqE, Math.PI / 2.0 - endLat);
                y = 2.0 * sphereA * rho * Math.Tan(endLat / 2.0) / c;
            }

            /* >>> Determine the number of vertices in the horizon <<< */
            azimuthTolerance = 0.25;
            // 360 / 0.25 + 0.5 = 1440.5, which truncates to 1440 vertices, one per quarter degree.
            oneofLon = 360.0 / azimuthTolerance + 0.5;
            num_vert = (int)oneofLon;

            /* >>> Initialize the horizon array <<< */
            horizon = new PeHorizon[1];

            /* >>> Fill in the horizon structure <<< */
            if (horizon != null)
            {
                horizon[0] = new PeHorizon();
                horizon[0].nump = 1;
                horizon[0].kind = 1;
                horizon[0].inclusive = 1;
                horizon[0].replicate = 0;
                // One extra slot holds a copy of the first vertex to close the ring.
                horizon[0].size = num_vert + 1;         /* number of vertices */
                horizon[0].coord = new double[horizon[0].size, 2];

                if (horizon[0].coord != null)
                {
                    /* >>> Fill in the vertices of the horizon <<< */
                    tll1 = 0.0;
                    // The step angle is π/180 × 0.25 radians, so 1440 steps sweep a full turn. The
                    // negated angle lays the ring out clockwise, starting at (y, 0).
                    tll2 = tolerance * azimuthTolerance;
                    for (i = 0; i < num_vert; i++)
                    {
                        horizon[0].coord[i, 0] = y * Math.Cos(-tll1);
                        horizon[0].coord[i, 1] = y * Math.Sin(-tll1);
                        tll1 += tll2;
                    }
                    horizon[0].coord[i, 0] = horizon[0].coord[0, 0];  // fill in the last copy
                    horizon[0].coord[i, 1] = horizon[0].coord[0, 1];
                }
                else
                {
                    horizon = null;
                }
            }

            return (horizon);

        }



        internal static int defaults(PE.PeParameter[] parms)
        {
            parms[0] = (PE.PeParmList.getParameter(100001));
            parms[1] = (PE.PeParmList.getParameter(100002));
            parms[2] = (PE.PeParmList.getParameter(100010));
            parms[3] = (PE.PeParmList.getParameter(100025));
            return (4);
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
            // Only the south pole is flagged, with location code 2 and geometry 1; is_entire_world
            // is not set here.
            pcsinfo.north_pole_location = 0;
            pcsinfo.north_pole_geometry = 0;
            pcsinfo.south_pole_location = 1 * 2;
            pcsinfo.south_pole_geometry = 1 * 1;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_central_meridian_vertical = true;
            pcsinfo.central_meridian = parm[2] / ang;
            return (0);
        }

    }
}
