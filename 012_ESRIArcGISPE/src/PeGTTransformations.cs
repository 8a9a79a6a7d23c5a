/*
 * Points are moved between the two geographic coordinate systems held by a PeGeogtran. The main
 * geogToGeog collects both spheroids, prime meridians and angular units, turns flattening into
 * eccentricity squared, and fills a 16-slot parameter vector according to the method code. Each
 * point is then scaled by the source unit factor and shifted by the source prime meridian. Next
 * comes the method's forward or inverse delegate, and last the point is shifted back and divided
 * by the target unit factor. The geog1ToGeog2 and geog2ToGeog1 wrappers fix the direction, and the
 * flat-array overloads copy through an n×2 array.
 */
using System;

namespace ESRI.ArcGIS.PE {

    /// <summary>
    /// This class provides functionality to transform spherical coordinates between geographic coordinate systems
    /// </summary>
    public class PeGTTransformations {
        /// <summary>
        /// Transforms coordinates between geographic coordinate systems
        /// </summary>
        /**<param name="geogtran">Transformation definition</param>
        <param name="n">Number of points to be transformed</param>
        <param name="coord">Coordinates of points</param>
        <param name="h">Height (optional)</param>
        <param name="direction">0 - geog1 to geog2, otherwise vice versa</param>
        <returns>Error code</returns> */
        public static int geogToGeog (PeGeogtran geogtran, int n, double[,] coord,  double[] h, 
                                                                                    int    direction) {
            // Column 0 of coord is longitude and column 1 is latitude, because the prime meridian
            // offset is only ever added to column 0.
            PeGeogcs        gcs1, gcs2;
            PeDatum         dat1, dat2;
            PeSpheroid      sph1, sph2;
            PePrimem        pm1, pm2;
            PeAngunit       unit1, unit2;
            PeMethod        method;
            PeMethodFunction forward, inverse;
            PeParameter[]   parminfo = new PeParameter[16];
            double[]        sph1vec = new double[2];
            double[]        sph2vec = new double[2];
            double[]        parvec = new double[16];
            double          unit1_factor, unit2_factor;
            double          east1, east2;
            bool            east1_west = false, east2_west = false;
            int             i, error_code;
            int             meth_code;

            for (i = 0; i < 16; i++) {
                parminfo[i] = null;
            }

            gcs1 = geogtran.getGeogcs1 ();
            gcs2 = geogtran.getGeogcs2 ();
            dat1 = gcs1.getDatum ();
            dat2 = gcs2.getDatum ();
            sph1 = dat1.getSpheroid ();
            sph2 = dat2.getSpheroid ();
            pm1 = gcs1.getPrimem ();
            pm2 = gcs2.getPrimem ();
            unit1 = gcs1.getUnit ();
            unit2 = gcs2.getUnit ();
            method = geogtran.getMethod ();
            forward = method.getForward ();
            inverse = method.getInverse ();
            meth_code = method.getCode ();
            // This replaces the array allocated above. The default branch reads slots 0 to 15, so
            // the transformation's parameter array must have at least 16 entries.
            parminfo = geogtran.getParameters ();

            // Get and adjust the spheroid information (semimajor axis, eccentricity squared)
            sph1vec[0] = sph1.getAxis ();
            sph1vec[1] = sph1.getFlattening ();
            // This turns flattening into eccentricity squared with e² = f(2 − f). For example, f =
            // 1/298.257223563 gives e² ≈ 0.00669438, and f = 0 (a sphere) gives 0.
            sph1vec[1] = sph1vec[1] * (2.0 - sph1vec[1]);

            sph2vec[0] = sph2.getAxis ();
            sph2vec[1] = sph2.getFlattening ();
            sph2vec[1] = sph2vec[1] * (2.0 - sph2vec[1]);

            east1 = pm1.getLongitude ();
            east2 = pm2.getLongitude ();
            unit1_factor = unit1.getUnitFactor ();
            unit2_factor = unit2.getUnitFactor ();
            // The constant is π/180. The prime meridian longitudes are treated as degrees and
            // turned into radians, so 180 becomes π.
            east1 = east1*0.017453292519943295;
            east2 = east2*0.017453292519943295;

            // Additional checks for some methods
            error_code = 0;
            // The case labels match codes in the built-in method table. Only the default branch
            // copies parameters and turns on the prime meridian shift flags.
            switch (meth_code) {
                case 109600:
                    // Null method
                    break;

                case 9601:
                    // Datums must be identical !!!
                    if (!dat1.isEqual (dat2)) {
                        // If the datums differ, the method returns 0 before any coordinate has
                        // been touched.
                        return 0;
                    }

                    // For longitude rotation, the prime meridian difference travels to the method
                    // in slot 5. For example, east1 = 0.04 and east2 = 0 give +0.04 going forward
                    // and −0.04 going back. The east flags stay false here, so the loops below add
                    // no extra shift.
                    parvec[5] = (direction == 0) ? (east1 - east2) : (east2 - east1);
                    break;

                case 9613:
                case 9615:
                case 109613:
                    // Grid based methods need their constants loaded
                    switch (geogtran.getConstStatus ()) {
                        case -1:
                            return -1;

                        case 0:
                            if (!geogtran.loadConstants ()) {
                                return -1;
                            }
                            break;

                        default:
                            break;
                    }

                    break;

                default:
                    // Get parameters from 'parminfo'
                    for (i = 0; i < 16; i++) {
                        if (parminfo[i] != null) {
                            parvec[i] = parminfo[i].getValue ();
                        }
                    }

                    // A flag is true only when its prime meridian is not zero. For null, longitude
                    // rotation and grid methods the flags remain false, so no shift is applied in
                    // the loops.
                    east1_west = (east1 != 0.0);
                    east2_west = (east2 != 0.0);

                    switch (meth_code) {
                        case 9606:
                        case 9607:
                        case 9636:
                        case 109607:
                            // Convert units (arc seconds to radians, ppm to scale)
                            parvec[3] *= 4.84813681109536e-06;
                            parvec[4] *= 4.84813681109536e-06;
                            parvec[5] *= 4.84813681109536e-06;
                            parvec[6] *= 1.0e-06;
                            break;

                        case 9619:
                            // Convert units (arc seconds to radians)
                            parvec[10] *= 4.84813681109536e-06;
                            parvec[11] *= 4.84813681109536e-06;
                            break;

                        default:
                            break;
                    }
                    break;
            }

            // Forward transformation
            if (direction == 0) {
                for (i = 0; i < n; i++) {
                    coord[i,1] *= unit1_factor;
                    coord[i,0] *= unit1_factor;

                    if (east1_west) {
                        // The sum is passed through PeMath.delta before it is stored.
                        coord[i,0] = PeMath.delta (coord[i,0] + east1);
                    }
                }

                // The delegate changes coord in place, and its return value becomes the result.
                // The loop after it runs even when that value is not 0.
                error_code = forward (geogtran, sph1vec, sph2vec, parvec, n, coord, h);

                for (i = 0; i < n; i++) {
                    if (east2_west) {
                        coord[i,0] = PeMath.delta (coord[i,0] - east2);
                    }

                    // Dividing by the target unit factor gives the output in geog2's units.
                    coord[i,1] /= unit2_factor;
                    coord[i,0] /= unit2_factor;
                }
            }
            // Inverse transformation
            else {
                // The inverse path swaps the roles: it starts from unit2 and east2 and ends with
                // east1 and unit1. sph1vec and sph2vec are still passed in the same order.
                for (i = 0; i < n; i++) {
                    coord[i,1] *= unit2_factor;
                    coord[i,0] *= unit2_factor;

                    if (east2_west) {
                        coord[i,0] = PeMath.delta (coord[i,0] + east2);
                    }
                }

                error_code = inverse (geogtran, sph1vec, sph2vec, parvec, n, coord, h);

                for (i = 0; i < n; i++) {
                    if (east1_west) {
                        coord[i,0] = PeMath.delta (coord[i,0] - east1);
                    }

                    coord[i,1] /= unit1_factor;
                    coord[i,0] /= unit1_factor;
                }
            }

            // Done !
            return error_code;
        }

        /**<summary>
        * This function converts from geog1 to geog2, both specified in the 
        * <see cref="PeGeogtran"/> structure.
        * </summary> ***/
        public static int geog1ToGeog2 (PeGeogtran geogtran, int n, double[,] coord, 
                                                                            double[] h) {
            // Direction 0 selects the forward delegate.
            return geogToGeog (geogtran, n, coord, h, 0); 
        }

        /**<summary>
        * This function converts from geog2 to geog1, both specified in the 
        * <see cref="PeGeogtran"/> structure.
        * </summary> ***/
        public static int geog2ToGeog1 (PeGeogtran geogtran, int n, double[,] coord, 
                                                                            double[] h) {
            // Any direction other than 0 selects the inverse delegate.
            return geogToGeog (geogtran, n, coord, h, 1); 
        }

        public static int geogToGeog (PeGeogtran geogtran, int n, double[] coord, double[] h, 
                                                                                    int    direction) {
            double[,] coord2 = new double[n,2];
            PeArrays.toDoubleDimension (coord, coord2, n);
            int res = geogToGeog (geogtran, n, coord2, h, direction);
            // The results are copied back into the caller's flat array whatever value the call
            // returned.
            PeArrays.toSingleDimension (coord2, coord, n);
            return res;
        }

        public static int geog1ToGeog2 (PeGeogtran geogtran, int n, double[] coord, 
                                                                             double[] h) {
            return geogToGeog (geogtran, n, coord, h, 0); 
        }

        public static int geog2ToGeog1 (PeGeogtran geogtran, int n, double[] coord, 
                                                                             double[] h) {
            return geogToGeog (geogtran, n, coord, h, 1); 
        }
    }
}
