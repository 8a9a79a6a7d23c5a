/*
 * Computes the visible horizon of a vertical near-side perspective view: a circle around a centre
 * point whose angular radius comes from the viewing height parm[15] and the spheroid's semimajor
 * axis and eccentricity. horizonGCS returns that circle in geographic coordinates, and horizonPCS
 * builds it and then projects its first ring in place. pcsinfo repeats the same radius calculation
 * to decide whether a pole lies inside or on the horizon. The registry entry ties these functions
 * to the defaults list of parameter slots.
 */
using System;
namespace ESRI.ArcGIS.PE {
    /// <exclude/>
    internal class PeHznVerticalNearSidePerspective {
        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm) {
            PeHorizon[] hzn = null;
            double a = sph[0], e = sph[1];
            double lat0 = parm[10];
            double lon0 = parm[11];
            double h = parm[15];
            // A negative or zero height gives no horizon, so callers receive null rather than a
            // circle.
            if (h < 0 || PeMacros.PE_ZERO(h)) {
                return null;
            }
            double cosph0 = Math.Cos(lon0);
            double sinph0 = Math.Sin(lon0);
            double u, q, c;
            // On a sphere q = a/(a+h), so c = acos(q) is the half-angle of the visible cap,
            // reduced slightly by (1-q)*2e-5. For h = a: q = 0.5, acos gives about 1.0472, minus
            // 1e-5.
            if (PeMacros.PE_SPHERE(e)) {
                u = h / a + 1;
                q = 1 / u;
                c = Math.Acos(q) - (1 - q) * 100 * 2e-07;
            } else {
                // On the ellipsoid the value read from parm[11] is the starting angle of a
                // fixed-point iteration. pcsinfo starts the same iteration from parm[11].
                double f = a / PeMath.w(e, lon0);
                // 9999 only forces the first pass. The loop then repeats until successive wphi
                // values differ by no more than 1e-15.
                double v = 9999;
                double wphi = lon0;
                double rr, temp;
                while (v > 1e-15) {
                    temp = wphi;
                    rr = cosph0 / Math.Cos(temp) * (f + h) / a;
                    wphi = lon0 - Math.Asin(f*e*sinph0*cosph0/(rr*a));
                    v = PeMacros.PE_ABS(wphi - temp);
                }
                double w = Math.Cos(wphi);
                // This guard avoids dividing by a zero cosine of wphi, falling back to (f+h)/a.
                if (PeMacros.PE_ZERO(w)) {
                    u = (f + h) / a;
                } else {
                    u = cosph0 / Math.Cos(wphi) * (f + h) / a;
                }
                q = 1 / u;
                c = Math.Acos(q) - (1 - q) * 100 * 2e-07;
            }
            // The tolerance angle c is passed as the circle's size, together with the two parm
            // values, to build the geographic horizon.
            hzn = PeHorizonGCSrtns.circleSetup(a, 0, lat0, lon0, c, 0.1);
            return hzn;
        }

        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm) {
            PeHorizon[] hzn = null;
            double a = sph[0], e = sph[1];
            double lat0 = parm[10];
            double lon0 = parm[11];
            double h = parm[15];
            if (h < 0 || PeMacros.PE_ZERO(h)) {
                return null;
            }
            double cosph0 = Math.Cos(lon0);
            double sinph0 = Math.Sin(lon0);
            double u, q, c;
            if (PeMacros.PE_SPHERE(e)) {
                u = h / a + 1;
                q = 1 / u;
                c = Math.Acos(q) - (1 - q) * 100 * 2e-07;
            } else {
                double f = a / PeMath.w(e, lon0);
                double v = 9999;
                double wphi = lon0;
                double rr, temp;
                while (v > 1e-15) {
                    temp = wphi;
                    rr = cosph0 / Math.Cos(temp) * (f + h) / a;
                    wphi = lon0 - Math.Asin(f*e*sinph0*cosph0/(rr*a));
                    v = PeMacros.PE_ABS(wphi - temp);
                }
                double w = Math.Cos(wphi);
                if (PeMacros.PE_ZERO(w)) {
                    u = (f + h) / a;
                } else {
                    u = cosph0 / Math.Cos(wphi) * (f + h) / a;                
                }
                q = 1 / u;
                c = Math.Acos(q) - (1 - q) * 100 * 2e-07;
            }
            hzn = PeHorizonPCSrtns.circleSetup(a, 0, lat0, lon0, c, 0.1);
            // Only the first horizon entry's coordinates are projected, overwriting them in place
            // with hzn[0].size points.
            if (hzn != null) {
                PePrjVerticalNearSidePerspective.forward(sph, parm, hzn[0].size, hzn[0].coord, null, null);
            }
            return hzn;
        }

        /// <summary>
        /// The registry entry under code 43049 links the horizon, defaults and pcsinfo functions
        /// for this projection. Its two null slots hold no function.
        /// </summary>
        internal static PeHorzListEntry vector = 
            new PeHorzListEntry(43049, new PeHorizonFunction(horizonGCS), new PeHorizonFunction(horizonPCS), null, null, new PePCSDefaultsFunction(defaults), new PePCSInfoFunction(pcsinfo));
        
        /// <summary>
        /// Fills five parameter slots, matching the indices the horizon functions read, and returns
        /// that count.
        /// </summary>
        internal static int defaults(PeParameter[] parms) {
            parms[0] = PeParmList.getParameter(100001); //semimajor_axis
            parms[1] = PeParmList.getParameter(100002); //semiminor_axis
            parms[10] = PeParmList.getParameter(100012);   //lon0
            parms[11] = PeParmList.getParameter(100022);     //lat0
            parms[15] = PeParmList.getParameter(100005); //alt0
            return 5;
        }

        internal static int pcsinfo(
            PePCSInfo pcsinfo,
            PeProjcs projcs,
            double[] sph,
            double ang,
            double[] parm) {

            // Unlike the horizon functions, there is no height check here. With h = 0, q = 1, so
            // the cap angle is 0 and lat_max becomes pi/2.
            double lat0 = parm[11];
            pcsinfo.is_horizon_edge_duplicated = false;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = false;

            double lat_max;
            double a = sph[0];
            double e = sph[1];
            double h = parm[15];
            if (PeMacros.PE_SPHERE(e)) {
                double u = h / a + 1;
                double q = 1 / u;
                lat_max = Math.Acos(q) - (1 - q) * 100 * 2e-07;
            } else {
                double cosph0 = Math.Cos(lat0);
                double sinph0 = Math.Sin(lat0);
                double f = a / PeMath.w(e, lat0);
                double v = 9999;
                double wphi = lat0;
                double rr, temp;
                while (v > 1e-15) {
                    temp = wphi;
                    rr = cosph0 / Math.Cos(temp) * (f + h) / a;
                    wphi = lat0 - Math.Asin(f*e*sinph0*cosph0/(rr*a));
                    v = PeMacros.PE_ABS(wphi - temp);
                }
                double w = Math.Cos(wphi);
                double u;
                if (PeMacros.PE_ZERO(w)) {
                    u = (f + h) / a;
                } else {
                    u = cosph0 / Math.Cos(wphi) * (f + h) / a;                
                }
                double q = 1 / u;
                lat_max = Math.Acos(q) - (1 - q) * 100 * 2e-07;
            }
            
            // lat_max is the latitude beyond which a pole falls inside the visible cap. For the
            // sphere with h = a it is about 0.5236.
            lat_max = PeDefs.PE_PI2 - lat_max;
            
            // Poles are coded 0 when outside the view, 1 when on the horizon edge and 2 when
            // inside. For example, with lat_max = 0.5236 and lat0 = 0.7, the north pole gets
            // location 2.
            if (PeMacros.PE_ABS(lat0) < lat_max) {
                pcsinfo.north_pole_location = 0;
                pcsinfo.north_pole_geometry = 0;
                pcsinfo.south_pole_location = 0;
                pcsinfo.south_pole_geometry = 0;
            } else if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0), lat_max)) {
                if (lat0 > 0) {
                    pcsinfo.north_pole_location = 1;
                    pcsinfo.north_pole_geometry = 1;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                } else {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    pcsinfo.south_pole_location = 1;
                    pcsinfo.south_pole_geometry = 1;
                }
            } else if (lat0 > 0) {
                pcsinfo.north_pole_location = 2;
                pcsinfo.north_pole_geometry = 1;
                pcsinfo.south_pole_location = 0;
                pcsinfo.south_pole_geometry = 0;
            } else {
                pcsinfo.north_pole_location = 0;
                pcsinfo.north_pole_geometry = 0;
                pcsinfo.south_pole_location = 2;
                pcsinfo.south_pole_geometry = 1;
            }
            pcsinfo.is_central_meridian_vertical = true;
            // Dividing by ang converts the radian value in parm[10] into the caller's angular
            // unit.
            pcsinfo.central_meridian = parm[10]/ang;
            return 0;
        }
    }
}
