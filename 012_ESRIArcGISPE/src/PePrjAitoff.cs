/*
 * Projects longitude/latitude to Aitoff x/y on a sphere of radius sph[0] and back, registered
 * through one PeProjListEntry. forward and inverse each rewrite coord rows in place relative to
 * the central meridian parm[2], and each returns the number of rows processed.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PePrjAitoff
    {
        internal static PE.PeProjListEntry vector = new PE.PeProjListEntry(43043, "ESRI", "10.1.0", "Aitoff", forward, inverse, null);

        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {

            double a = sph[0];
            double lam0 = parm[2];
            double value1, value2, dlam, phi, D, alfa, fx, fy;
            int i;
            int n_out = 0;

            for (i = 0; i < n_in; i++)
            {

                dlam = PE.PeMath.delta(coord[i, 0] - lam0);
                phi = coord[i, 1];

                value1 = dlam / 2.0;
                value2 = Math.Cos(phi);
                // D is the cosine of the angular distance alfa from the map center. alfa/sin(alfa)
                // is then the scale factor, which is set to its limit of 1 at the center to avoid
                // 0/0.
                D = value2 * Math.Cos(value1);
                alfa = Math.Acos(D);

                if (PE.PeMacros.PE_ZERO(alfa))
                    alfa = 1.0;
                else
                    alfa = alfa / Math.Sin(alfa);

                fx = a * alfa;

                // Example: phi = 0 and dlam = π/2 give D ≈ 0.7071, alfa = π/4 and a factor of ≈
                // 1.1107, so x = 2a · 1.1107 · 0.7071 ≈ 1.5708a and y = 0.
                fx = 2.0 * fx * value2 * Math.Sin(value1);
                fy = a * alfa * Math.Sin(phi);

                // then put coords, coming back to center...
                coord[i, 0] = fx;
                coord[i, 1] = fy;
                n_out++;
            }
            return (n_out);

        }

        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double a = sph[0];
            double lam0 = parm[2];

            double dlam = 0.0, dphi = 0.0;
            double x, y, ax, ay, beta, S1_3, sBeta, cBeta;

            int i;
            int n_out = 0;
            for (i = 0; i < n_in; i++)
            {

                x = coord[i, 0];
                y = coord[i, 1];

                ax = x / 2.0;
                ay = Math.Sqrt(ax * ax + y * y);

                // beta recovers forward's alfa from the distance to the origin after halving x.
                // With x = 1.5708a and y = 0: ax = ay ≈ 0.7854a, beta = π/4, dlam = 2 ·
                // atan2(equal, equal) = π/2, and phi = 0.
                beta = ay / a;
                sBeta = ax * Math.Sin(beta);
                cBeta = ay * Math.Cos(beta);

                // A zero ay would make the division by ay below see zero. That case maps to the
                // central meridian on the equator.
                if (!PE.PeMacros.PE_ZERO(ay))
                {
                    dlam = 2.0 * Math.Atan2(sBeta, cBeta);
                    S1_3 = y * Math.Sin(beta) / ay;
                    dphi = Math.Asin(S1_3);
                }
                else
                {
                    dlam = 0.0;
                    dphi = 0.0;
                }

                // then put coords, coming back to center...
                coord[i, 0] = PE.PeMath.delta(dlam + lam0);
                coord[i, 1] = dphi;
                n_out++;
            }
            return (n_out);
        }
    }
}
