/*
 * Implements the Eckert VI projection on a sphere of radius sph[0], converting the first n_in rows
 * of coord in place and returning the row count. forward finds the auxiliary angle z by Newton's
 * method, then scales x by 1 + cos z and y by z. inverse recovers latitude in closed form from z =
 * ECKVI·y/(2R), so only forward iterates.
 */
using System;

using PeMath = ESRI.ArcGIS.PE.PeMath;
using PeMacros = ESRI.ArcGIS.PE.PeMacros;

namespace ESRI.ArcGIS.PE
{
    class PePrjEckertVI
    {
        private const double ECKVI = 2.267508027238226;

        static internal PeProjListEntry vector = new PeProjListEntry
            (43010,
             "ESRI",
             "10.1.0",
             "Eckert_VI",
             new PeProjectionFunction(forward),
             new PeProjectionFunction(inverse),
             null);
        static internal int forward(double[] sph, double[] parm,
            int n_in, double[,] coord,
            int[] iconst, double[] dconst)
        {
            double rf = sph[0];
            double lonc = parm[2];
            double lat, lon, x, y, z, bigZ;
            int i;
            int rtn = 0;
            for (i = 0; i < n_in; i++)
            {
                lat = coord[i, 1];
                lon = PeMath.delta(coord[i, 0] - lonc);

                //****************************************************
                // Solve the following equation for z
                // z + sin(z) = bigZ ( = (1 + pi/2) sin (lat))
                //
                // i.e. Solve: f(z) = z + sin(z) - bigZ = 0
                //****************************************************
                double oldZ;
                double f, deriv, delta;
                bigZ = 2.5707963267948966 * Math.Sin(lat);
                // Starting from z = lat, each step subtracts f(z)/(1 + cos z). The loop ends only
                // when PE_ZERO judges the step negligible, or after more than 50 steps. Example:
                // lat = 0 gives bigZ = 0 and f = 0 on the first step, so z = 0, y = 0 and x =
                // 2R·lon/ECKVI. lat = 90° gives z = π/2 at once.
                oldZ = lat;
                for (int j = 0; n_in != 0; j++)
                {
                    f = oldZ + Math.Sin(oldZ) - bigZ;
                    deriv = 1.0 + Math.Cos(oldZ);
                    delta = f / deriv;
                    if (PeMacros.PE_ZERO(delta))
                    {
                        break;
                    }
                    oldZ -= delta;
                    if (j > 50.0)
                        break;
                }
                z = oldZ;

                x = (rf * (1.0 + Math.Cos(z)) * lon / ECKVI);
                y = 2.0 * (rf * z) / ECKVI;

                coord[i, 0] = x;
                coord[i, 1] = y;
                rtn++;
            }
            return rtn;
        }

        static internal int inverse(double[] sph, double[] parm,
            int n_in, double[,] coord,
            int[] iconst, double[] dconst)

        {
            double rf = sph[0];
            double lonc = parm[2];
            double lat, lon, x, y, z, bigZ;
            int i;
            int rtn = 0;

            for (i = 0; i < n_in; i++)
            {
                x = coord[i, 0];
                y = coord[i, 1];

                z = (ECKVI * y / (2.0 * rf));
                bigZ = (z + Math.Sin(z)) / 2.5707963267948966;
                // Clamps to [-1, 1], so a y slightly past the pole line gives ±90° instead of NaN
                // from Asin.
                bigZ = Math.Abs(bigZ) <= 1.0 ?
                       bigZ : bigZ > 0.0 ? 1 : -1;
                lat = Math.Asin(bigZ);

                // Uses the unclamped z. Every row is counted; nothing marks points outside the
                // map.
                lon = (ECKVI * x / (rf * (1.0 + Math.Cos(z))));

                coord[i, 1] = lat;
                coord[i, 0] = PeMath.delta(lon + lonc);

                rtn++;
            }
            return rtn;
        }
    }
}
