/*
 * Implements Behrmann's cylindrical equal-area projection, with the standard parallel fixed at 30
 * degrees through COS30, for a sphere or an ellipsoid as PeMacros.PE_SPHERE decides from sph[1].
 * constants builds the per-projection values: two for a sphere, eight for an ellipsoid. forward
 * and inverse take that array as dconst, or build it themselves when it is null. Both convert the
 * first n_in rows of coord in place, with longitude in column 0 relative to the central meridian
 * parm[2], and return the number of rows converted. The ellipsoidal inverse iterates for latitude.
 */
using System;

using PeMath = ESRI.ArcGIS.PE.PeMath;
using PeMacros = ESRI.ArcGIS.PE.PeMacros;

namespace ESRI.ArcGIS.PE
{
    class PePrjBehrmann
    {
        /// <summary>
        /// Registers code 43017 with forward, inverse and constants, so the dconst arrays these
        /// functions read follow the layout constants builds.
        /// </summary>
        static internal PeProjListEntry vector = new PeProjListEntry
            (43017,
             "ESRI",
             "10.1.0",
             "Behrmann",
             new PeProjectionFunction(forward),
             new PeProjectionFunction(inverse),
             new PePCSConstFunction(constants));

        private const double COS30 = 0.86602540378443864676;

        static internal int forward(double[] sph, double[] parm,
            int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants constantsInfo = null;

            double rf = sph[0];
            double e = sph[1];
            double lonc = parm[2];
            double lat, lon, x, y;

            double spKb = 0.0;
            double spKcosphi1 = 0.0;

            double sp = 0.0;
            double csp = 0.0;
            double kb = 0.0;
            double dd = 0.0;
            double s1 = 0.0;

            if (dconst == null)
            {
                constantsInfo = constants(sph, parm);
                if (constantsInfo == null)
                    return (0);
                dconst = constantsInfo.getDvals();
                iconst = constantsInfo.getIvals();
            }

            if (PeMacros.PE_SPHERE(e))
            {
                // Sphere layout: dconst[0] is R·cos30 and dconst[1] is R/cos30, as written by
                // constants.
                spKb = dconst[0];
                spKcosphi1 = dconst[1];
            }
            else
            {
                sp = dconst[0];
                csp = dconst[1];
                kb = dconst[2];
                dd = dconst[3];
                s1 = dconst[4];
            }

            int i, j;
            j = 0;
            for (i = 0; i < n_in; i++)
            {
                lat = coord[i, 1];
                lon = PeMath.delta(coord[i, 0] - lonc);
                if (PeMacros.PE_SPHERE(e))
                {
                    // Example with R = 1: a point 1 radian east of the central meridian at 30°N
                    // gives x = 0.86603 and y = sin 30° / 0.86603 = 0.57735. The 1/cos30 stretch
                    // of y offsets the cos30 shrink of x, which keeps area.
                    x = spKb * lon;
                    y = spKcosphi1 * Math.Sin(lat);
                }
                else
                {
                    double rsin;
                    double lsin;
                    double grad;
                    double lat1;

                    lsin = Math.Sin(lat);
                    rsin = sp * lsin;
                    grad = 1.0 - e * lsin * lsin;
                    // lat1 is not a latitude. It is s1·(sin φ/(1 − e·sin²φ) − ln((1 − √e·sin φ)/(1
                    // + √e·sin φ))/(2√e)), with e taken from sph[1], and y is that value scaled by
                    // dd.
                    lat1 = s1 * (lsin / grad - Math.Log((1.0 - rsin) / (1.0 + rsin)) / csp);

                    x = kb * lon;
                    y = dd * lat1;
                }

                coord[i, 0] = x;
                coord[i, 1] = y;
                j++;
            }
            return j;
        }

        static internal int inverse(double[] sph, double[] parm,
            int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants constantsInfo = null;

            double rf = sph[0];
            double e = sph[1];
            double lonc = parm[2];
            double ll;
            double lat, lon, x, y;
            double spKb = 0.0;
            double spKcosphi1 = 0.0;

            double sp = 0.0;
            double csp = 0.0;
            double kb = 0.0;
            double s1 = 0.0;
            double k1sinphi1 = 0.0;
            double ec4dd = 0.0;
            double k0 = 0.0;

            if (dconst == null)
            {
                constantsInfo = constants(sph, parm);
                if (constantsInfo == null)
                    return (0);
                dconst = constantsInfo.getDvals();
                iconst = constantsInfo.getIvals();
            }
            if (PeMacros.PE_SPHERE(e))
            {
                spKb = dconst[0];
                spKcosphi1 = dconst[1];
            }
            else
            {
                sp = dconst[0];
                csp = dconst[1];
                kb = dconst[2];
                s1 = dconst[4];
                k1sinphi1 = dconst[5];
                ec4dd = dconst[6];
                k0 = dconst[7];
            }

            int i, j;
            j = 0;

            for (i = 0; i < n_in; i++)
            {
                x = coord[i, 0];
                y = coord[i, 1];
                if (PeMacros.PE_SPHERE(e))
                {
                    double dsinphi1 = y / spKcosphi1;
                    // Clamps the sine to [-1, 1], so a y slightly beyond the top or bottom edge
                    // returns a pole instead of NaN from Asin. For example, y = 1.2·dconst[1]
                    // gives latitude π/2.
                    dsinphi1 = (Math.Abs(dsinphi1) <= 1.0) ? dsinphi1 : dsinphi1 > 0.0 ? 1 : -1;
                    lon = x / spKb;
                    lat = Math.Asin(dsinphi1);
                }
                else
                {
                    lon = x / kb;
                    // With the values built in constants, ll works out to forward's lat1 divided
                    // by ec4dd, so ±1 marks a pole. The cases 0 and ±1 are answered directly,
                    // without iteration.
                    ll = y * k1sinphi1 / k0;
                    if (PeMacros.PE_ZERO(ll))
                    {
                        lat = 0.0;
                    }
                    else if (PeMacros.PE_EQ(1.0, Math.Abs(ll)))
                    {
                        lat = PeMacros.PE_SGN(Math.PI / 2.0, ll);
                    }
                    else
                    {
                        double arg1, lsin;
                        double gradi;
                        double qqq;
                        double qq;
                        double spmlat;
                        // Starting maxit large forces at least one pass. The loop stops once
                        // successive estimates differ by at most 1e-16, or after 10 passes, and
                        // the last estimate is used either way.
                        double maxit = 9999.0;
                        long k;

                        arg1 = ec4dd * ll;
                        qqq = arg1 / s1;
                        // Asin(arg1/2) is only the starting guess for the iteration.
                        qq = Math.Asin(arg1 / 2);

                        for (k = 0; maxit > 1.0e-16 && k < 10; k++)
                        {
                            lat = qq;
                            lsin = Math.Sin(lat);
                            spmlat = sp * lsin;
                            gradi = 1.0 - e * lsin * lsin;
                            qq = lat + gradi * gradi * (qqq - lsin / gradi +
                                       Math.Log((1.0 - spmlat) / (1.0 + spmlat)) / csp)
                                   / (2.0 * Math.Cos(lat));
                            maxit = Math.Abs(lat - qq);
                        }
                        lat = qq;
                    }
                }
                lon = PeMath.delta(lon + lonc);
                coord[i, 0] = lon;
                coord[i, 1] = lat;
                j++;
            }
            return j;
        }

        static internal PeConstants constants(double[] sph, double[] parm)
        {
            PeConstants info = new PeConstants();
            int ivalDim = 2;
            double rf = sph[0];
            double e = sph[1];
            int dvalDim = PeMacros.PE_SPHERE(e) ? 2 : 8;

            double coslat, k01, k02;
            double sp, csp, dd, s1, k1sinphi1, kb, ec4dd;
            double k0, q;

            info.ivals = new int[ivalDim];
            info.dvals = new double[dvalDim];
            // ivals records the array lengths: ivals[0] is its own length, 2, and ivals[1] is the
            // length of dvals.
            info.ivals[0] = ivalDim;
            info.ivals[1] = dvalDim;

            coslat = COS30;

            if (PeMacros.PE_SPHERE(e))
            {
                k01 = rf * coslat;
                k02 = rf / coslat;
                info.dvals[0] = k01;
                info.dvals[1] = k02;
            }
            else
            {
                // Ellipsoid layout, in order: √e, 2√e, kb (x scale), dd (y scale), 1 − e,
                // k1sinphi1, ec4dd and k0. sph[1] acts as the squared eccentricity, since its
                // square root is taken. inverse reads every slot except dd.
                sp = Math.Sqrt(e);
                csp = 2.0 * sp;
                q = (coslat) / PeMath.w(e, 0.5235987755982988);
                kb = rf * q;
                k1sinphi1 = 2.0 * q;
                dd = rf / k1sinphi1;
                s1 = 1.0 - e;
                // ec4dd equals forward's lat1 expression evaluated at sin φ = 1, so dividing by it
                // in inverse normalises the pole to ±1.
                ec4dd = 1.0 - s1 / csp * Math.Log((1.0 - sp) / (1.0 + sp));
                k0 = rf * ec4dd;
                info.dvals[0] = sp;
                info.dvals[1] = csp;
                info.dvals[2] = kb;
                info.dvals[3] = dd;
                info.dvals[4] = s1;
                info.dvals[5] = k1sinphi1;
                info.dvals[6] = ec4dd;
                info.dvals[7] = k0;
            }

            return info;
        }
    }
}
