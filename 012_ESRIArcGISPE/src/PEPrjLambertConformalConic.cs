/*
 * Projects longitude and latitude to Lambert conformal conic x/y and back, overwriting coord in
 * place. forward, inverse and constants test the standard parallels in parm[3] and parm[4] in the
 * same order. Both parallels at one pole hand off to PePrjStereographic. Parallels of equal size
 * and opposite sign, including both at 0, hand off to PePrjMercator. A single polar parallel is
 * rejected. Only the remaining cases use the cone math here. For those, constants stores cone,
 * radiusFactor and rho0 at dvals[0..2], plus 18 values for phi_to_chi_wconst on an ellipsoid. Both
 * directions unpack that layout, applying scale from parm[5] after projecting and removing it
 * before inverting.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PePrjLambertConformalConic
    {
        /// <summary>
        /// Binds code 43020 and the name Lambert_Conformal_Conic to the three methods below.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(43020, "ESRI", "10.1.0", "Lambert_Conformal_Conic", new PeProjectionFunction(PePrjLambertConformalConic.forward), new PeProjectionFunction(PePrjLambertConformalConic.inverse), new PePCSConstFunction(PePrjLambertConformalConic.constants));

        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants peConstants = null;
            double[] subParm = new double[16];
            double[] chiConst = null;
            double e2 = sph[1];
            double centralMeridian = parm[2];
            double stdParallel1 = parm[3];
            double stdParallel2 = parm[4];
            double scale = parm[5];
            double originLat = parm[6];
            // When both parallels sit at the same pole, cone = sin(±pi/2) has magnitude 1. The
            // stereographic code is then used, with that pole as its origin latitude in subParm[6]
            // and the same scale.
            if (PeMacros.PE_EQ(stdParallel1, stdParallel2) && PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel1), 1.5707963267948966))
            {
                subParm[0] = parm[0];
                subParm[1] = parm[1];
                subParm[2] = parm[2];
                subParm[6] = parm[3];
                subParm[5] = parm[5];
                int result = PePrjStereographic.forward(sph, subParm, n_in, coord, iconst, dconst);
                // The stereographic origin sits at the pole. Projecting the requested origin
                // latitude and subtracting its northing moves false northing zero to that
                // latitude. The call uses subParm, which carries the same false easting and
                // northing, so they are already in the origin value.
                if (!PeMacros.PE_EQ(stdParallel1, originLat))
                {
                    double[,] origin = new double[1, 2];
                    origin[0, 0] = centralMeridian;
                    origin[0, 1] = originLat;
                    PePrjStereographic.forward(sph, subParm, 1, origin, iconst, dconst);
                    for (int i = 0; i < n_in; i++)
                    {
                        coord[i, 1] -= origin[0, 1];
                    }
                }
                return result;
            }
            // Equal and opposite parallels, such as 30° and -30° or both 0, make ln(cos1/cos2)
            // zero and so the cone constant zero; Mercator is used instead. subParm[5] stays 0
            // here, and scale is applied by the loop below.
            if (PeMacros.PE_EQ(stdParallel1, -stdParallel2))
            {
                subParm[0] = parm[0];
                subParm[1] = parm[1];
                subParm[2] = parm[2];
                subParm[3] = parm[3];
                int result2 = PePrjMercator.forward(sph, subParm, n_in, coord, iconst, dconst);
                if (originLat != 0.0)
                {
                    double[,] origin = new double[1, 2];
                    origin[0, 0] = centralMeridian;
                    origin[0, 1] = originLat;
                    // The origin northing is subtracted before the scaling loop, so the shift is
                    // scaled together with each point.
                    PePrjMercator.forward(sph, parm, 1, origin, iconst, dconst);
                    for (int j = 0; j < n_in; j++)
                    {
                        coord[j, 1] -= origin[0, 1];
                    }
                }
                for (int k = 0; k < n_in; k++)
                {
                    coord[k, 0] *= scale;
                    coord[k, 1] *= scale;
                }
                return result2;
            }
            // One parallel at a pole, but not both at the same pole, has no handling here: nothing
            // is converted and 0 is returned.
            if (PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel1), 1.5707963267948966) || PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel2), 1.5707963267948966))
            {
                return 0;
            }
            if (dconst == null)
            {
                peConstants = PePrjLambertConformalConic.constants(sph, parm);
                if (peConstants == null)
                {
                    return 0;
                }
                dconst = peConstants.getDvals();
                iconst = peConstants.getIvals();
            }
            // The layout comes from constants: [0] is cone, [1] is radiusFactor, [2] is rho0, and
            // on an ellipsoid the constants that phi_to_chi_wconst needs start at [3].
            double cone = dconst[0];
            double radiusFactor = dconst[1];
            double rho0 = dconst[2];
            if (!PeMacros.PE_SPHERE(e2))
            {
                chiConst = new double[dconst.Length - 3];
                System.Array.Copy(dconst, 3, chiConst, 0, dconst.Length - 3);
            }
            int count = 0;
            for (int l = 0; l < n_in; l++)
            {
                double lat = coord[l, 1];
                double dLon = PeMath.delta(coord[l, 0] - centralMeridian);
                double t;
                double rho;
                double theta;
                double x;
                double y;
                if (PeMacros.PE_SPHERE(e2))
                {
                    // A latitude at or beyond either pole is moved just inside it and keeps its
                    // sign. This keeps t slightly above 0 at the north pole and finite at the
                    // south pole, so Pow(t, cone) stays finite for either sign of cone.
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat), 1.5707963267948966) || PeMacros.PE_ABS(lat) > 1.5707963267948966)
                    {
                        lat = PeMacros.PE_SGN(1.570796326794891, lat);
                    }
                    // Worked example: lat 30° gives t = tan(30°) ≈ 0.5774 and rho =
                    // radiusFactor·0.5774^cone. When lat equals originLat and dLon is 0, rho
                    // equals rho0, so y = 0.
                    t = System.Math.Tan(0.7853981633974483 - lat / 2.0);
                    rho = radiusFactor * System.Math.Pow(t, cone);
                    theta = cone * dLon;
                    x = rho * System.Math.Sin(theta);
                    y = rho0 - rho * System.Math.Cos(theta);
                }
                else
                {
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat), 1.5707963267948966) || PeMacros.PE_ABS(lat) > 1.5707963267948966)
                    {
                        lat = PeMacros.PE_SGN(1.570796326794891, lat);
                    }
                    // The ellipsoid path is the spherical one with lat replaced by its
                    // phi_to_chi_wconst value.
                    t = System.Math.Tan(0.7853981633974483 - PeMath3.phi_to_chi_wconst(e2, lat, chiConst) / 2.0);
                    rho = radiusFactor * System.Math.Pow(t, cone);
                    theta = cone * dLon;
                    x = rho * System.Math.Sin(theta);
                    y = rho0 - rho * System.Math.Cos(theta);
                }
                coord[l, 0] = scale * x;
                coord[l, 1] = scale * y;
                count++;
            }
            return count;
        }

        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants peConstants = null;
            double[] subParm = new double[16];
            double[] chiConst = null;
            double e2 = sph[1];
            double centralMeridian = parm[2];
            double stdParallel1 = parm[3];
            double stdParallel2 = parm[4];
            double originLat = parm[6];
            double scale = parm[5];
            // This reverses the stereographic hand-off. The origin northing, computed exactly as
            // forward computes it, is added back before the stereographic inverse runs.
            if (PeMacros.PE_EQ(stdParallel1, stdParallel2) && PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel1), 1.5707963267948966))
            {
                subParm[0] = parm[0];
                subParm[1] = parm[1];
                subParm[2] = parm[2];
                subParm[6] = parm[3];
                subParm[5] = parm[5];
                if (!PeMacros.PE_EQ(stdParallel1, originLat))
                {
                    double[,] origin = new double[1, 2];
                    origin[0, 0] = centralMeridian;
                    origin[0, 1] = originLat;
                    PePrjStereographic.forward(sph, subParm, 1, origin, iconst, dconst);
                    for (int i = 0; i < n_in; i++)
                    {
                        coord[i, 1] += origin[0, 1];
                    }
                }
                return PePrjStereographic.inverse(sph, subParm, n_in, coord, iconst, dconst);
            }
            // This undoes the forward Mercator branch in reverse order: scale is divided out
            // first, then the origin northing is added, then the Mercator inverse runs with
            // subParm.
            if (PeMacros.PE_EQ(stdParallel1, -stdParallel2))
            {
                subParm[0] = parm[0];
                subParm[1] = parm[1];
                subParm[2] = parm[2];
                subParm[3] = parm[3];
                for (int j = 0; j < n_in; j++)
                {
                    coord[j, 0] /= scale;
                    coord[j, 1] /= scale;
                }
                if (originLat != 0.0)
                {
                    double[,] origin = new double[1, 2];
                    origin[0, 0] = centralMeridian;
                    origin[0, 1] = originLat;
                    PePrjMercator.forward(sph, parm, 1, origin, iconst, dconst);
                    for (int k = 0; k < n_in; k++)
                    {
                        coord[k, 1] += origin[0, 1];
                    }
                }
                return PePrjMercator.inverse(sph, subParm, n_in, coord, iconst, dconst);
            }
            if (PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel1), 1.5707963267948966) || PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel2), 1.5707963267948966))
            {
                return 0;
            }
            if (dconst == null)
            {
                peConstants = PePrjLambertConformalConic.constants(sph, parm);
                if (peConstants == null)
                {
                    return 0;
                }
                dconst = peConstants.getDvals();
                iconst = peConstants.getIvals();
            }
            double cone = dconst[0];
            double radiusFactor = dconst[1];
            double rho0 = dconst[2];
            if (!PeMacros.PE_SPHERE(e2))
            {
                chiConst = new double[dconst.Length - 3];
                System.Array.Copy(dconst, 3, chiConst, 0, dconst.Length - 3);
            }
            int count = 0;
            for (int l = 0; l < n_in; l++)
            {
                // Scale is removed up front, so rho0, radiusFactor and the cone formulas work in
                // unscaled units.
                double x = coord[l, 0] / scale;
                double y = coord[l, 1] / scale;
                double dy;
                double rho;
                double theta;
                double t;
                double lat;
                double lon;
                if (PeMacros.PE_SPHERE(e2))
                {
                    dy = rho0 - y;
                    // rho takes the sign of cone. radiusFactor carries that sign too, because
                    // constants divides by cone, so rho/radiusFactor is positive and Pow returns a
                    // real t even when cone is negative.
                    rho = PeMath2.zabs(x, dy);
                    rho = PeMacros.PE_SGN(rho, cone);
                    // When cone is negative, both axes are flipped before Atan2 so that theta
                    // matches the forward theta = cone·dLon.
                    theta = ((cone > 0.0) ? System.Math.Atan2(x, dy) : System.Math.Atan2(-x, -dy));
                    t = System.Math.Pow(rho / radiusFactor, 1.0 / cone);
                    // This inverts t = tan(pi/4 - lat/2). For example, t = 0.5774 gives pi/2 -
                    // 2·(pi/6) = pi/6, which is 30°.
                    lat = 1.5707963267948966 - 2.0 * System.Math.Atan(t);
                    lon = theta / cone;
                }
                else
                {
                    dy = rho0 - y;
                    rho = PeMath2.zabs(x, dy);
                    rho = PeMacros.PE_SGN(rho, cone);
                    theta = ((cone > 0.0) ? System.Math.Atan2(x, dy) : System.Math.Atan2(-x, -dy));
                    t = System.Math.Pow(rho / radiusFactor, 1.0 / cone);
                    double chi = 1.5707963267948966 - 2.0 * System.Math.Atan(t);
                    // On an ellipsoid the same formula yields chi, which is turned into latitude
                    // with chi_to_phi_wconst and the stored constants.
                    lat = PeMath3.chi_to_phi_wconst(e2, chi, chiConst);
                    lon = theta / cone;
                }
                // When the central meridian is 0, a longitude that overshoots ±pi by less than
                // 1e-15 is pinned to exactly ±pi, keeping its sign, before PeMath.delta is
                // applied.
                if (centralMeridian == 0.0)
                {
                    double absLon = PeMacros.PE_ABS(lon);
                    if (absLon > 3.141592653589793)
                    {
                        if ((absLon -= 3.141592653589793) < 1E-15)
                        {
                            lon = PeMacros.PE_SGN(3.141592653589793, lon);
                        }
                    }
                }
                coord[l, 1] = lat;
                coord[l, 0] = PeMath.delta(lon + centralMeridian);
                count++;
            }
            return count;
        }

        /// <summary>
        /// The stereographic and Mercator cases return those projections' constants, so forward and
        /// inverse can pass dconst straight through to them. The single-pole case returns an empty
        /// object. Otherwise dvals holds cone, radiusFactor and rho0 (3 slots on a sphere), plus 18
        /// chi constants on an ellipsoid (21 slots). ivals holds the two lengths.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            PeConstants peConstants = new PeConstants();
            double semiMajor = sph[0];
            double e2 = sph[1];
            double originLat = parm[6];
            double stdParallel1 = parm[3];
            double stdParallel2 = parm[4];
            if (PeMacros.PE_EQ(stdParallel1, stdParallel2) && PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel1), 1.5707963267948966))
            {
                // Only the central meridian, the pole as origin latitude, and scale are copied for
                // the stereographic constants.
                double[] subParm = new double[16];
                subParm[2] = parm[2];
                subParm[6] = parm[3];
                subParm[5] = parm[5];
                return PePrjStereographic.constants(sph, subParm);
            }
            if (PeMacros.PE_EQ(stdParallel1, -stdParallel2))
            {
                return PePrjMercator.constants(sph, parm);
            }
            if (PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel1), 1.5707963267948966) || PeMacros.PE_EQ(PeMacros.PE_ABS(stdParallel2), 1.5707963267948966))
            {
                return peConstants;
            }
            int ivalCount = 2;
            int dvalCount = PeMacros.PE_SPHERE(e2) ? 3 : 21;
            peConstants.ivals = new int[ivalCount];
            peConstants.dvals = new double[dvalCount];
            peConstants.ivals[0] = ivalCount;
            peConstants.ivals[1] = dvalCount;
            double cos1 = System.Math.Cos(stdParallel1);
            double cos2 = System.Math.Cos(stdParallel2);
            double t0;
            double t1;
            double t2;
            double cone;
            double radiusFactor;
            double rho0;
            if (PeMacros.PE_SPHERE(e2))
            {
                t0 = System.Math.Tan(0.7853981633974483 - originLat / 2.0);
                t1 = System.Math.Tan(0.7853981633974483 - stdParallel1 / 2.0);
                t2 = System.Math.Tan(0.7853981633974483 - stdParallel2 / 2.0);
                // t0 is made non-negative because Math.Pow returns NaN for a negative base raised
                // to a fractional cone.
                t0 = ((t0 < 0.0) ? PeMacros.PE_ABS(t0) : t0);
                // Equal parallels give cone = sin(parallel); otherwise cone is a ratio of logs.
                // Sphere example with parallels 30° and 60°: ln(cos30/cos60) = 0.5493 and
                // ln(0.5774/0.2679) = 0.7677, so cone ≈ 0.7155.
                if (PeMacros.PE_EQ(stdParallel1, stdParallel2))
                {
                    cone = System.Math.Sin(stdParallel1);
                }
                else
                {
                    cone = (System.Math.Log(cos1) - System.Math.Log(cos2)) / (System.Math.Log(t1) - System.Math.Log(t2));
                }
                // f makes rho at the first standard parallel equal a·cos1/cone. rho0 is rho at the
                // origin latitude, and forward measures y from it.
                double f = cos1 / (cone * System.Math.Pow(t1, cone));
                radiusFactor = semiMajor * f;
                rho0 = radiusFactor * System.Math.Pow(t0, cone);
            }
            else
            {
                double[] chiConst = new double[peConstants.dvals.Length - 3];
                // The chi constants are filled and copied to dvals[3..20] before the t values are
                // computed, because every phi_to_chi_wconst call reads them.
                PeMath3.chi_conformal_constants(e2, chiConst, 0);
                System.Array.Copy(chiConst, 0, peConstants.dvals, 3, chiConst.Length);
                t0 = System.Math.Tan(0.7853981633974483 - PeMath3.phi_to_chi_wconst(e2, originLat, chiConst) / 2.0);
                t1 = System.Math.Tan(0.7853981633974483 - PeMath3.phi_to_chi_wconst(e2, stdParallel1, chiConst) / 2.0);
                t2 = System.Math.Tan(0.7853981633974483 - PeMath3.phi_to_chi_wconst(e2, stdParallel2, chiConst) / 2.0);
                t0 = ((t0 < 0.0) ? PeMacros.PE_ABS(t0) : t0);
                // On an ellipsoid, each cosine is divided by PeMath.w at its parallel, and the t
                // values use the phi_to_chi_wconst latitude. Otherwise the cone, f and rho0
                // formulas match the spherical ones.
                double m1 = cos1 / PeMath.w(e2, stdParallel1);
                double m2 = cos2 / PeMath.w(e2, stdParallel2);
                if (PeMacros.PE_EQ(stdParallel1, stdParallel2))
                {
                    cone = System.Math.Sin(stdParallel1);
                }
                else
                {
                    cone = (System.Math.Log(m1) - System.Math.Log(m2)) / (System.Math.Log(t1) - System.Math.Log(t2));
                }
                double f = m1 / (cone * System.Math.Pow(t1, cone));
                radiusFactor = semiMajor * f;
                rho0 = radiusFactor * System.Math.Pow(t0, cone);
            }
            // The values are stored in the order forward and inverse read them back.
            peConstants.dvals[0] = cone;
            peConstants.dvals[1] = radiusFactor;
            peConstants.dvals[2] = rho0;
            return peConstants;
        }
    }
}
