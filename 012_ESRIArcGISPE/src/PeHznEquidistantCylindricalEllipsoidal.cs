/*
 * Code 43061 is registered with horizon callbacks for an ellipsoidal equidistant cylindrical
 * projection. The projected horizon is an axis-aligned rectangle built straight from the spheroid
 * and the standard parallel, with no projection call. Defaults add standard parallel 1 in slot 3.
 * pcsinfo sets fixed pole and shape flags and scales the central meridian by ang.
 */
namespace ESRI.ArcGIS.PE {
    class PeHznEquidistantCylindricalEllipsoidal {
        static internal PeHorzListEntry vector = new PeHorzListEntry (
            43061,                              // Code for EquidistantCylindricalEllipsoidal 
            new PeHorizonFunction (horizonGCS),
            new PeHorizonFunction (horizonPCS),
            null,
            null,
            new PePCSDefaultsFunction (defaults),
            new PePCSInfoFunction (pcsinfo));

        static internal PeHorizon[] horizonGCS (double[] sph, double[] parm) {
            return PeHorizonGCSrtns.normalCylindrical (sph, parm);
        }

        static internal PeHorizon[] horizonPCS (double[] sph, double[] parm) {
            PeHorizon[]  hznarray = null;
            double       semi   = sph[0];
            double       ecc    = sph[1];
            // Slot 3 is standard parallel 1, as set up by defaults. It is passed to cos, so it is
            // taken to be in radians.
            double       theta1 = parm[3];
            double       x, y, scale, h, k;

            // Allocate and set horizon information
            hznarray = new PeHorizon[1];

            // Allocate and set horizon[0]
            if (hznarray != null) {
                hznarray[0] = new PeHorizon ();
                hznarray[0].nump = 1; 
                hznarray[0].kind = 0; 
                hznarray[0].inclusive = 1; 
                hznarray[0].replicate = 0; 
                // Two points form the rectangle's opposite corners, min first and max second.
                hznarray[0].size = 2;
                hznarray[0].coord = new double[hznarray[0].size, 2];

                if (hznarray[0].coord != null) {
                    // Calculate coordinates used for workspace window and other
                    x = PeMacros.PE_ZERO (theta1) ? semi : semi * System.Math.Cos (theta1);
                    scale = PeMacros.PE_SPHERE (ecc) || PeMacros.PE_ZERO (theta1) ? 1.0 : 
                                                                                    PeMath.w (ecc, theta1);
                    // On a sphere, h is the radius. Otherwise it comes from PeMath.rect_r.
                    h = PeMacros.PE_SPHERE (ecc) ? semi : PeMath.rect_r (semi, ecc);
                    // k is the half-width and y is the half-height. For example, a sphere with
                    // semi = 6378137 and θ1 = 0 gives k ≈ 20037508.34 and y ≈ 10018754.17.
                    k = x * System.Math.PI/scale;
                    y = h * (System.Math.PI/2.0);

                    // Set the horizon coordinates
                    hznarray[0].coord[0, 0] = -k + 1.0e-6;
                    hznarray[0].coord[0, 1] = -y;

                    hznarray[0].coord[1, 0] = k - 1.0e-6;
                    hznarray[0].coord[1, 1] = y;
                }

                else {
                    hznarray = null;
                }
            }

            // Done
            return hznarray;
        }

        static internal int defaults (PeParameter[] parms) {
            parms[0] = PeParmList.getParameter (100001);    // False easting
            parms[1] = PeParmList.getParameter (100002);    // False northing
            parms[2] = PeParmList.getParameter (100010);    // Central meridian
            parms[3] = PeParmList.getParameter (100025);    // Standard parallel 1
            // Four slots, 0 to 3, are filled.
            return 4;
        }

        static internal int pcsinfo (PePCSInfo pcsinfo, PeProjcs projcs, double[]    sph, 
                                                                         double      ang,
                                                                         double[]    parm) {
            // Set extra information (not in tables)
            pcsinfo.north_pole_location = 1;
            pcsinfo.north_pole_geometry = 2;
            pcsinfo.south_pole_location = 1;
            pcsinfo.south_pole_geometry = 2;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_entire_world = true;
            pcsinfo.is_central_meridian_vertical = true;

            // Central meridian is easy
            pcsinfo.central_meridian = parm[2]/ang;

            // Done !
            return 0;
        } 
    }
}
