/*
 * Applies a Molodensky datum shift between two spheroids, registered as method 9604. forward moves
 * each point's longitude, latitude and optional height in place, using the three translations and
 * the differences in semi-major axis and flattening. inverse reuses forward with the spheroids
 * swapped and the translations negated, and defaults lists the three parameters forward reads.
 */
using System;

namespace ESRI.ArcGIS.PE {
    internal class PeMthMolodensky {
        internal static PeMethListEntry vector = new PeMethListEntry(9604,
            "EPSG",
            "7.8.4",
            "Molodensky",
            new PeMethodFunction(forward),
            new PeMethodFunction(inverse),
            null,
            new PeGTDefaultsFunction(defaults));

        /// <summary>
        /// coord[i,0] is longitude and coord[i,1] is latitude, both in radians. When h is given it
        /// holds heights, which are shifted too. n is returned unchanged, so no point is ever
        /// reported as failed.
        /// </summary>
        internal static int forward(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h) {
            double a, e, a1, e1;
            a = sph1[0];
            e = sph1[1];
            a1 = sph2[0];
            e1 = sph2[1];

            double dx = parm[0], dy = parm[1], dz = parm[2];
            // sph[1] is used as the squared eccentricity. For 0.00669438, sqrt(1 - e) is
            // 0.99664719, so f comes out as 0.00335281, about 1/298.257.
            double f = 1.0 - System.Math.Sqrt(1.0 - e);
            double f1 = 1.0 - System.Math.Sqrt(1.0 - e1);
            double da = a1 - a, df = f1 - f;
            int i;
            double phi, delta_phi;
            double lambda, delta_lambda;
            double h1, delta_h;
            double clat, slat, csl, ssl;
            double cm, cn, rm_h;
            for (i = 0; i < n; i++) {
                phi = coord[i, 1];
                lambda = coord[i, 0];
                h1 = (h != null) ? h[i] : 0.0;
                slat = System.Math.Sin(phi);
                clat = System.Math.Cos(phi);
                csl = System.Math.Sin(lambda);
                ssl = System.Math.Cos(lambda);

                cm = PeMath.m(a, e, phi);
                cn = PeMath.n(a, e, phi);
                rm_h = PeMath.w(e, phi);
                delta_phi =
                    (-slat * ssl * dx - slat * csl * dy + clat * dz
                        + e * slat * clat / rm_h * da
                        + slat * clat
                            * (cm / (1.0 - f) + cn
                                    * (1.0 - f))
                            * df)
                    / (cm + h1);
                // At a pole cos(phi) is zero, so the longitude change is set to 0 instead of
                // dividing by zero.
                delta_lambda =
                    PeMacros.PE_EQ(clat, 0.0)
                        ? 0.0
                        : (-csl * dx + ssl * dy) / (clat
                            * (cn + h1));
                delta_h =
                    clat * ssl * dx + clat * csl * dy + slat * dz - rm_h * da + a * (1.0 - f) / rm_h
                        * slat
                        * slat * df;
                phi += delta_phi;
                lambda += delta_lambda;
                h1 += delta_h;
                // The first-order shift can carry a latitude past a pole, so it is clamped to the
                // range -pi/2 to pi/2.
                coord[i, 1] = (phi > Math.PI / 2) ? Math.PI / 2 : (phi < -Math.PI / 2) ? -Math.PI / 2 : phi;
                coord[i, 0] = PeMath.delta(lambda);
                if (h != null)
                    h[i] = h1;
            }
            return n;
        }

        internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h) {
            // The spheroid differences change sign through the swap. pparm entries past index 2
            // stay zero.
            double[] pparm = new double[16];

            for (int i = 0; i < 16; i++)
                pparm[i] = 0;
            pparm[0] = -parm[0];
            pparm[1] = -parm[1];
            pparm[2] = -parm[2];
            return forward(geogtran, sph2, sph1, pparm, n, coord, h);
        }

        internal static int defaults(PeParameter[] parms) {
            parms[0] = PeParmList.getParameter(100040);
            parms[1] = PeParmList.getParameter(100041);
            parms[2] = PeParmList.getParameter(100042);
            return 3;
        }
    }
}
