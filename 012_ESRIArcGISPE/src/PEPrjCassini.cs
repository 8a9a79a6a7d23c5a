/*
 * Converts arrays of longitude and latitude in radians to scaled Cassini x/y and back, overwriting
 * coord in place, on a sphere or an ellipsoid as sph[1] decides. forward and inverse read the same
 * parm slots: 2 is the central meridian, 5 the scale and 6 the origin latitude. When no dconst
 * block is passed, either direction builds one with constants and reads it through getDvals. On an
 * ellipsoid that block holds mu0, rectRadius and 18 series constants, which both directions unpack
 * the same way; on a sphere it is null and unused. Each direction returns the number of points
 * written, or 0 if constants yields null.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PePrjCassini
    {
        /// <summary>
        /// Binds code 43028 and the name Cassini to the three methods below, which share the
        /// parameter layout the delegates require.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(43028, "ESRI", "10.1.0", "Cassini", new PeProjectionFunction(PePrjCassini.forward), new PeProjectionFunction(PePrjCassini.inverse), new PePCSConstFunction(PePrjCassini.constants));

        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants peConstants = null;
            double mu0 = 0.0;
            double rectRadius = 0.0;
            double[] muConst = null;
            double semiMajor = sph[0];
            double e2 = sph[1];
            double centralMeridian = parm[2];
            double originLat = parm[6];
            double scale = parm[5];
            // A block built earlier by constants can be passed to avoid rebuilding it on every
            // call; a null dconst is rebuilt here.
            if (dconst == null)
            {
                peConstants = PePrjCassini.constants(sph, parm);
                if (peConstants == null)
                {
                    return 0;
                }
                dconst = peConstants.getDvals();
                iconst = peConstants.getIvals();
            }
            if (!PeMacros.PE_SPHERE(e2))
            {
                // The layout matches constants: [0] is mu0, [1] is rectRadius, and [2..] holds the
                // constants phi_to_mu_wconst needs, copied out so that they start at index 0.
                mu0 = dconst[0];
                rectRadius = dconst[1];
                muConst = new double[dconst.Length - 2];
                System.Array.Copy(dconst, 2, muConst, 0, dconst.Length - 2);
            }
            int count = 0;
            for (int i = 0; i < n_in; i++)
            {
                double lat = coord[i, 1];
                double dLon = PeMath.delta(coord[i, 0] - centralMeridian);
                // A latitude within tolerance of ±pi/2 is moved a hair inside the pole and keeps
                // its sign, so Tan(lat) and the series are evaluated just short of the pole.
                if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat), 1.5707963267948966))
                {
                    lat = PeMacros.PE_SGN(1.570796326794891, lat);
                }
                double x;
                double y;
                if (PeMacros.PE_SPHERE(e2))
                {
                    double sinLon = System.Math.Sin(dLon);
                    // Math.Sin(pi) is about 1.2e-16, not 0. Zeroing it puts a point on the
                    // antimeridian exactly at x = 0.
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(dLon), 3.141592653589793) && PeMacros.PE_ABS(3.141592653589793 - PeMacros.PE_ABS(dLon)) < 2E-16)
                    {
                        sinLon = 0.0;
                    }
                    // Worked example with lat 0 and dLon 0.5: sinB = sin 0.5, so x = 0.5·a and y =
                    // a·(atan2(0, cos 0.5) - originLat) = -a·originLat.
                    double sinB = System.Math.Cos(lat) * sinLon;
                    x = semiMajor * System.Math.Asin(sinB);
                    y = semiMajor * (System.Math.Atan2(System.Math.Tan(lat), System.Math.Cos(dLon)) - originLat);
                }
                else
                {
                    double cosLat = System.Math.Cos(lat);
                    double tanLat = System.Math.Tan(lat);
                    double tanSq = tanLat * tanLat;
                    double nu = PeMath.n(semiMajor, e2, lat);
                    // c is e2·cos²lat/(1-e2). With a1 = dLon·cosLat, the powers a1 to a5, tanSq
                    // and c are the only inputs to the fifth-order series below.
                    double c = e2 * cosLat * cosLat / (1.0 - e2);
                    double a1 = dLon * cosLat;
                    double a2 = a1 * a1;
                    double a3 = a1 * a2;
                    double a4 = a1 * a3;
                    double a5 = a1 * a4;
                    double mu = PeMath3.phi_to_mu_wconst(e2, lat, muConst);
                    x = nu * (a1 - tanSq * a3 / 6.0 - (8.0 - tanSq + 8.0 * c) * tanSq * a5 / 120.0);
                    // The rectRadius·(mu - mu0) term is zero at originLat, so a point at the
                    // origin latitude on the central meridian maps to (0, 0).
                    y = rectRadius * (mu - mu0) + nu * tanLat * (a2 / 2.0 + (5.0 - tanSq + 6.0 * c) * a4 / 24.0);
                }
                // Only scale is applied here; this method adds no false easting or northing.
                coord[i, 0] = x * scale;
                coord[i, 1] = y * scale;
                count++;
            }
            return count;
        }

        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants peConstants = null;
            double mu0 = 0.0;
            double rectRadius = 0.0;
            double[] muConst = null;
            double semiMajor = sph[0];
            double e2 = sph[1];
            double centralMeridian = parm[2];
            double originLat = parm[6];
            double scale = parm[5];
            if (dconst == null)
            {
                peConstants = PePrjCassini.constants(sph, parm);
                if (peConstants == null)
                {
                    return 0;
                }
                dconst = peConstants.getDvals();
                iconst = peConstants.getIvals();
            }
            if (!PeMacros.PE_SPHERE(e2))
            {
                mu0 = dconst[0];
                rectRadius = dconst[1];
                muConst = new double[dconst.Length - 2];
                System.Array.Copy(dconst, 2, muConst, 0, dconst.Length - 2);
            }
            int count = 0;
            for (int i = 0; i < n_in; i++)
            {
                double x = coord[i, 0];
                double y = coord[i, 1];
                double lat;
                double lon;
                if (PeMacros.PE_SPHERE(e2))
                {
                    // The origin latitude is added back after the northing is divided by a·scale.
                    // The easting is divided by a·scale as well.
                    double d = y / (semiMajor * scale) + originLat;
                    double xr = x / (semiMajor * scale);
                    double cosD = System.Math.Cos(d);
                    double sinD = System.Math.Sin(d);
                    double cosX = System.Math.Cos(xr);
                    double tanX = System.Math.Tan(xr);
                    // This test passes only when |xr| is just beyond pi/2 within tolerance.
                    // Replacing Cos and Tan with 0 and ±1e100 then gives lat = 0 and lon ≈ ±pi/2.
                    if (PeMacros.PE_ABS(xr) > 1.5707963267948966 && PeMacros.PE_EQ(PeMacros.PE_ABS(xr), 1.5707963267948966))
                    {
                        cosX = 0.0;
                        tanX = 1E+100 * PeMacros.PE_SGN(1.0, xr);
                    }
                    // Zeroing cosD makes Atan2(tanX, 0) return exactly ±pi/2 for a nonzero tanX,
                    // instead of a value skewed by the residual that Cos leaves.
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(d), 1.5707963267948966) && PeMacros.PE_ABS(1.5707963267948966 - PeMacros.PE_ABS(d)) < 2E-16)
                    {
                        cosD = 0.0;
                    }
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(d), 3.141592653589793) && PeMacros.PE_ABS(3.141592653589793 - PeMacros.PE_ABS(d)) < 2E-16)
                    {
                        sinD = 0.0;
                    }
                    // Worked example with x = 0, y = 0 and originLat = 0: d = 0 and xr = 0, so lat
                    // = asin(0) = 0 and lon = atan2(0, 1) = 0, which is the origin.
                    lat = System.Math.Asin(sinD * cosX);
                    lon = System.Math.Atan2(tanX, cosD);
                }
                else
                {
                    // The footpoint latitude comes from the rectifying latitude of the northing.
                    // The inverse series is then expanded in D = x/(scale·ν1).
                    double mu = mu0 + y / (rectRadius * scale);
                    // The footpoint uses the same constant block as the phi_to_mu_wconst call in
                    // forward.
                    double lat1 = PeMath3.mu_to_phi_wconst(e2, mu, muConst);
                    double cosLat1 = System.Math.Cos(lat1);
                    double tanLat1 = System.Math.Tan(lat1);
                    double tanSq = tanLat1 * tanLat1;
                    double nu1 = PeMath.n(semiMajor, e2, lat1);
                    double rho1 = PeMath.m(semiMajor, e2, lat1);
                    double d1 = x / (nu1 * scale);
                    double d2 = d1 * d1;
                    double d3 = d1 * d2;
                    double d4 = d1 * d3;
                    double d5 = d1 * d4;
                    // When x = 0, every power of d1 vanishes, so lat = lat1 and lon = 0. Scale has
                    // already been removed through d1.
                    lat = lat1 - nu1 * tanLat1 / rho1 * (d2 / 2.0 - (1.0 + 3.0 * tanSq) * d4 / 24.0);
                    lon = (d1 - tanSq * d3 / 3.0 + (1.0 + 3.0 * tanSq) * tanSq * d5 / 15.0) / cosLat1;
                }
                coord[i, 1] = lat;
                coord[i, 0] = PeMath.delta(lon + centralMeridian);
                count++;
            }
            return count;
        }

        /// <summary>
        /// Builds the block that forward and inverse read. On a sphere both arrays are null. On an
        /// ellipsoid, ivals holds the array lengths (2, 20), and dvals holds mu0 at [0], rectRadius
        /// at [1] and 18 series constants at [2..19].
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            PeConstants peConstants = new PeConstants();
            double semiMajor = sph[0];
            double e2 = sph[1];
            double originLat = parm[6];
            if (PeMacros.PE_SPHERE(e2))
            {
                peConstants.ivals = null;
                peConstants.dvals = null;
            }
            else
            {
                int ivalCount = 2;
                int dvalCount = 20;
                peConstants.ivals = new int[ivalCount];
                peConstants.dvals = new double[dvalCount];
                peConstants.ivals[0] = ivalCount;
                peConstants.ivals[1] = dvalCount;
                if (!PeMacros.PE_SPHERE(e2))
                {
                    double rectRadius = PeMath.rect_r(semiMajor, e2);
                    double[] muConst = new double[peConstants.dvals.Length - 2];
                    // The series constants must be filled before mu0 is computed, because
                    // phi_to_mu_wconst reads them for the origin latitude.
                    PeMath3.mu_rectifying_constants(e2, muConst, 0);
                    System.Array.Copy(muConst, 0, peConstants.dvals, 2, muConst.Length);
                    double mu0 = PeMath3.phi_to_mu_wconst(e2, originLat, muConst);
                    peConstants.dvals[0] = mu0;
                    peConstants.dvals[1] = rectRadius;
                }
            }
            return peConstants;
        }
    }
}
