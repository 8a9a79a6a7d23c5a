/*
 * Converts longitude/latitude to Eckert V x/y on a sphere of radius sph[0] and back, registered
 * through one PeProjListEntry. Both directions rewrite coord rows in place relative to the central
 * meridian parm[2] and return the row count.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PePrjEckertV
    {
        private const double ECKV = 2.267508027238226;

        internal static PE.PeProjListEntry vector = new PE.PeProjListEntry(43011, "ESRI", "10.1.0", "Eckert_V", forward, inverse, null);

        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double a = sph[0];
            double lam0 = parm[2];
            double phi;
            double dphi, dlam;
            int i;
            int n_out = 0;
            for (i = 0; i < n_in; i++)
            {
                // first, get coords...
                phi = coord[i, 1];
                dlam = PE.PeMath.delta(coord[i, 0] - lam0);
                // Then solve formula
                dphi = a * (1.0 + Math.Cos(phi)) * dlam / ECKV;
                dlam = 2.0 * a * phi / ECKV;
                // then put coords, coming back to center...
                coord[i, 0] = dphi;
                coord[i, 1] = dlam;
                n_out++;
            }
            return (n_out);
        }

        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double a = sph[0];
            double lam0 = parm[2];
            double phi, lam;
            double xl, dphi;
            int i;
            int n_out = 0;
            for (i = 0; i < n_in; i++)
            {
                // first, get coords...
                lam = coord[i, 0];
                dphi = coord[i, 1];
                // Then solve formula!
                phi = ECKV * dphi / (2.0 * a);
                xl = ECKV * lam / (a * (1.0 + Math.Cos(phi)));
                // then put coords, coming back to center...
                coord[i, 1] = phi;
                coord[i, 0] = PE.PeMath.delta(xl + lam0);
                n_out++;
            }
            return (n_out);
        }
    }
}
