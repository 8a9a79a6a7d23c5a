/*
 * Implements the double stereographic projection, registered as entry 43038. On a sphere both
 * directions hand straight to PePrjStereographic. On an ellipsoid, forward maps each point to a
 * latitude and longitude on a conformal sphere and then projects stereographically on that sphere.
 * inverse calls the stereographic inverse first, then undoes the mapping by solving for latitude
 * with Newton iteration. constants precomputes the sphere radius, the scale k and the factor p
 * that both directions read from dconst.
 */
using System;

namespace ESRI.ArcGIS.PE {
    internal class PePrjDoubleStereographic {
        internal static PeProjListEntry vector = new PeProjListEntry(43038,
            "ESRI",
            "10.1.0",
            "Double_Stereographic",
            new PeProjectionFunction(forward),
            new PeProjectionFunction(inverse),
            new PePCSConstFunction(constants));

        /// <summary>
        /// coord holds longitude in column 0 and latitude in column 1 on input and is overwritten
        /// in place. Missing constants are built here, and a null result returns 0.
        /// </summary>
        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
            int i, n;
            n = 0;

            PeConstants rdconst;
            rdconst = null;

            double a;
            a = sph[0];
            double e;
            e = sph[1];

            if (PeMacros.PE_SPHERE(e)) {
                n = PePrjStereographic.forward(sph, parm, n_in, coord, iconst, dconst);
            }
            else {
                double fe, fn;
                double k0;
                double lcm;
                double lam;
                double c, chi;
                double chic;
                double k;
                double lcg;
                double rlcm;
                double e_sin;
                double e_cosc;
                double[] psph, pparm;
                double lcm_max, test_lcm;

                psph = new double[2];
                pparm = new double[16];

                k0 = parm[5];
                fn = parm[6];
                lcm = parm[2];
                e_sin = Math.Sqrt(e);
                if (dconst == null) {
                    rdconst = constants(sph, parm);
                    if (rdconst == null)
                        return 0;
                    dconst = rdconst.getDvals();
                    iconst = rdconst.getIvals();
                }
                // These locals follow dconst slots, not the names constants uses: fe reads slot 3,
                // which holds rg; chic reads slot 4, which holds phip; and lcg reads slot 7, which
                // holds p.
                fe = dconst[3];
                chic = dconst[4];
                k = dconst[6];
                lcg = dconst[7];

                // lcm_max equals 2 * pi / k - pi, the bound past which a relative longitude is
                // pulled in. With k = 1 it is pi, and k = 1.001 gives about 3.13532.
                test_lcm = 2.0 * (Math.PI - Math.PI / k);
                lcm_max = Math.PI - test_lcm;

                for (i = 0; i < n_in; i++) {
                    chi = coord[i, 1];

                    rlcm = PeMath.delta(coord[i, 0] - lcm);
                    // Only the north pole is special-cased, because tan(pi/4 + chi/2) is infinite
                    // there. At the south pole the general formula gives tan 0 = 0 and c = -pi/2.
                    if (PeMacros.PE_EQ(chi, Math.PI / 2)) {
                        c = Math.PI / 2;
                    }
                    else {
                        e_cosc = Math.Sin(chi);
                        // e_sin is the eccentricity. At the origin latitude this returns phip,
                        // because p is built for that in constants.
                        c = 2.0 * Math.Atan(lcg * Math.Pow(Math.Tan(Math.PI / 4 + chi / 2) * Math.Pow((1 - e_sin * e_cosc) / (1 + e_sin * e_cosc), e_sin / 2), k)) - Math.PI / 2;
                    }

                    if (PeMacros.PE_ABS(rlcm) > lcm_max) {
                        // PE_SGN gives half the excess the sign of rlcm, so the longitude moves
                        // toward zero. With lcm_max 3.0, a value of 3.1 becomes 3.05.
                        rlcm = rlcm - PeMacros.PE_SGN((PeMacros.PE_ABS(rlcm) - lcm_max) / 2.0, rlcm);
                    }

                    lam = k * rlcm;

                    coord[i, 1] = c;
                    coord[i, 0] = lam;
                }

                // The sphere has radius rg, scale k0, origin latitude phip and zero central
                // longitude, since the longitude offset was already removed and scaled by k.
                psph[0] = fe;
                psph[1] = 0.0;
                pparm[5] = k0;
                pparm[6] = chic;
                pparm[2] = 0.0;
                n = PePrjStereographic.forward(psph, pparm, n_in, coord, iconst, dconst);
            }
            return n;
        }

        /// <summary>
        /// inverse reverses forward: the stereographic inverse puts sphere latitude and longitude
        /// into coord, and each point is then taken back to the ellipsoid. The count from that call
        /// is discarded, and every point is counted.
        /// </summary>
        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {

            int i, n;
            n = 0;

            PeConstants rdconst;
            rdconst = null;

            double a;
            a = sph[0];
            double e;
            e = sph[1];

            if (PeMacros.PE_SPHERE(e)) {
                n = PePrjStereographic.inverse(sph, parm, n_in, coord, iconst, dconst);
            }
            else {
                double fe, fn;
                double k0;
                double lcm;
                double c, chi, chi_old, delta;
                double chic;
                double rlcm;
                double k;
                double lcg;
                double e_sin;
                double cosc;
                double m, csc;
                double tmp, a1, a2;
                double[] psph, pparm;
                double lcm_max, test_lcm;
                int j;
                bool go;

                psph = new double[2];
                pparm = new double[16];

                k0 = parm[5];
                fn = parm[6];
                lcm = parm[2];
                e_sin = Math.Sqrt(e);
                if (dconst == null) {
                    rdconst = constants(sph, parm);
                    if (rdconst == null)
                        return 0;
                    dconst = rdconst.getDvals();
                    iconst = rdconst.getIvals();
                }
                chic = dconst[4];
                lcg = dconst[7];
                fe = dconst[3];
                k = dconst[6];

                psph[0] = fe;
                psph[1] = 0.0;
                pparm[5] = k0;
                pparm[6] = chic;
                pparm[2] = 0.0;
                n = PePrjStereographic.inverse(psph, pparm, n_in, coord, iconst, dconst);

                test_lcm = 2.0 * (Math.PI - Math.PI / k);
                lcm_max = Math.PI - test_lcm;

                n = 0;
                chic = 0.0;

                for (i = 0; i < n_in; i++) {
                    chi = coord[i, 1];
                    c = coord[i, 0];
                    // Dividing by k undoes forward's scaling. The excess step undoes forward's
                    // half-excess pull: |r'| = (|r| + lcm_max) / 2 gives back |r| = |r'| + (|r'| -
                    // lcm_max), so 3.05 returns to 3.1.
                    rlcm = c / k;
                    if (PeMacros.PE_ABS(rlcm) > lcm_max) {
                        rlcm = rlcm + PeMacros.PE_SGN(PeMacros.PE_ABS(rlcm) - lcm_max, rlcm);
                    }

                    // Newton iteration finds the geodetic latitude whose sphere latitude is chi,
                    // starting from chi itself. At most 31 passes run, since j starts at 1 and the
                    // loop stops once j exceeds 30 or PE_ZERO accepts the step.
                    if (PeMacros.PE_EQ(chi, Math.PI / 2)) {
                        chic = Math.PI / 2;
                    }
                    else {
                        chi_old = chi;
                        go = true;
                        j = 1;
                        while (go) {
                            if (PeMacros.PE_EQ(PeMacros.PE_ABS(chi_old), Math.PI / 2)) {
                                chic = PeMacros.PE_SGN(Math.PI / 2, chi_old);
                                delta = 0.0;
                            }
                            else {
                                csc = Math.Sin(chi_old);
                                cosc = Math.Cos(chi_old);
                                tmp = Math.PI / 4 + chi_old / 2.0;
                                a1 = Math.Tan(tmp);
                                a2 = Math.Pow((1.0 - e_sin * csc) / (1.0 + e_sin * csc), e_sin / 2.0);
                                m = Math.Cos(tmp);
                                // delta is the mismatch between forward's value of tan(pi/4 +
                                // c/2), that is p times the bracket raised to k evaluated at the
                                // guess, and the target tan(pi/4 + chi/2). cosc is reused to hold
                                // its derivative.
                                delta =
                                    lcg * Math.Pow(a1 * a2, k) - Math.Tan(Math.PI / 4 + chi / 2.0);
                                cosc =
                                    k
                                    * lcg
                                    * Math.Pow(a1 * a2, k - 1)
                                    * (a2
                                        * (0.5 / (m * m) - a1 * (e * cosc) / (1.0 - e * csc * csc)));
                                chic = chi_old - delta / cosc;
                                delta = chic - chi_old;
                            }
                            if (PeMacros.PE_ZERO(delta) || j > 30)
                                go = false;
                            else {
                                chi_old = chic;
                                j++;
                            }
                        }
                    }

                    coord[i, 1] = chic;
                    coord[i, 0] = PeMath.delta(rlcm + lcm);
                    n++;
                }
            }
            return n;
        }

        /// <summary>
        /// Builds 3 values for a sphere: 2 * a * k0, then the sine and cosine of origin latitude
        /// parm[6]. For an ellipsoid it builds 8, in the order fe, lcg, chic, rg, phip, c, k, p.
        /// iconst holds the two counts.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            double a;
            a = sph[0];
            double e;
            e = sph[1];
            double k0;
            k0 = parm[5];
            double fn;
            fn = parm[6];
            double lcm;
            lcm = parm[2];

            double fe, chic, lcg, k, sin_cc, cos_cc, c;
            double phip, p;
            double e_sin;

            PeConstants constants;
            constants = new PeConstants();

            int[] iconst;
            int nic;
            nic = 2;
            double[] dconst;
            int ndc;
            ndc = PeMacros.PE_SPHERE(e) ? 3 : 8;

            constants.ivals = new int[nic];
            constants.dvals = new double[ndc];

            iconst = constants.ivals;
            dconst = constants.dvals;
            iconst[0] = nic;
            iconst[1] = ndc;

            if (PeMacros.PE_SPHERE(e)) {
                fe = 2.0 * a * k0;
                sin_cc = Math.Sin(fn);
                cos_cc = Math.Cos(fn);
                dconst[0] = fe;
                dconst[1] = sin_cc;
                dconst[2] = cos_cc;
            }
            else {
                e_sin = Math.Sqrt(e);
                // At a polar origin k is 1, phip is the pole, and p is the limit of the general
                // factor there. This avoids tan(pi/4 + fn/2), which is infinite at the north pole.
                if (PeMacros.PE_EQ(PeMacros.PE_ABS(fn), Math.PI / 2)) {
                    sin_cc = PeMacros.PE_SGN(1.0, fn);
                    k = 1.0;
                    p = Math.Pow((1 + e_sin) / (1 - e_sin), e_sin / 2);
                    phip = PeMacros.PE_SGN(Math.PI / 2, fn);
                    c = lcm;
                    lcg = sin_cc;
                    chic = 0.0;
                }
                else {
                    cos_cc = Math.Cos(fn);
                    sin_cc = Math.Sin(fn);
                    // For fn = 0, k is sqrt(1 + e / (1 - e)) and phip is 0.
                    k = Math.Sqrt(1 + ((e * Math.Pow(cos_cc, 4)) / (1 - e)));
                    phip = Math.Asin(sin_cc / k);
                    c = k * lcm;
                    // p is chosen so that forward maps the origin latitude fn to phip: p times the
                    // bracket raised to k then equals tan(pi/4 + phip/2).
                    p =
                        Math.Tan(Math.PI / 4 + phip / 2)
                        * Math.Pow(Math.Tan(Math.PI / 4 + fn / 2) * Math.Pow((1 - e_sin * sin_cc) / (1 + e_sin * sin_cc), e_sin / 2), -k);
                    lcg = Math.Sin(phip);
                    chic = Math.Cos(phip);
                }
                double w1;
                double rm1;
                double rn1;
                double rg;
                // rg is the square root of the product of the meridian radius rm1 and the
                // prime-vertical radius rn1 at the origin latitude, with sin_cc taken as ±1 at a
                // polar origin.
                w1 = 1.0 - (e * sin_cc * sin_cc);
                rm1 = (a * (1.0 - e)) / Math.Pow(w1, 1.5);
                rn1 = a / Math.Sqrt(w1);
                rg = Math.Sqrt(rm1 * rn1);
                fe = 2.0 * rg * k0;

                dconst[0] = fe;
                dconst[1] = lcg;
                dconst[2] = chic;
                dconst[3] = rg;
                dconst[4] = phip;
                dconst[5] = c;
                dconst[6] = k;
                dconst[7] = p;
            }
            return constants;
        }
    }
}
