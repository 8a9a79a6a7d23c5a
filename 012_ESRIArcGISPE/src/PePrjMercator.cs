/*
 * Computes the Mercator projection. The registry entry in vector binds the forward, inverse and
 * constant-building functions under one name. All three share a constant array built by constants:
 * index 0 holds cos(phits), divided by PeMath.w on an ellipsoid; index 1 holds that value times
 * the semimajor axis and serves as the scale ko; on an ellipsoid, indices 2 to 19 hold
 * conformal-latitude series constants. forward and inverse build that array themselves when given
 * none, and both rewrite coord in place, with column 0 as longitude or X and column 1 as latitude
 * or Y.
 */
namespace ESRI.ArcGIS.PE {
    using System;

    internal class PePrjMercator {
        internal static PeProjListEntry vector = new PeProjListEntry(0xa7fc, "ESRI", "10.1.0", "Mercator", new PeProjectionFunction(PePrjMercator.forward), new PeProjectionFunction(PePrjMercator.inverse), new PePCSConstFunction(PePrjMercator.constants));

        /// <summary>
        /// Projects n_in longitude/latitude pairs, in radians as the π/2 pole test implies, into
        /// X/Y in place. sph[0] is the semimajor axis, sph[1] is e, and parm[2] is the central
        /// meridian. Returns the number of points converted, which is n_in, or 0 when no constants
        /// could be obtained.
        /// </summary>
        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
            PeConstants kvalues = null;
            double semimajor = 0.0;
            double e = 0.0;
            double clam0 = 0.0;
            double lampp = 0.0;
            double phipp = 0.0;
            double X = 0.0;
            double Y = 0.0;
            double ko = 0.0;
            double[] eangle = null;
            semimajor = sph[0];
            e = sph[1];
            clam0 = parm[2];
            // A null dconst means the caller supplied no constants, so they are computed here and
            // used only for this call.
            if (dconst == null) {
                kvalues = constants(sph, parm);
                if (kvalues == null) {
                    return 0;
                }
                dconst = kvalues.getDvals();
                iconst = kvalues.getIvals();
            }
            double dclam0 = dconst[0];
            ko = dconst[1];
            // The sphere case needs no series; on an ellipsoid, everything after the first two
            // constants is copied out as the series for phi_to_chi_wconst.
            if (!PeMacros.PE_SPHERE(e)) {
                eangle = new double[dconst.Length - 2];
                Array.Copy(dconst, 2, eangle, 0, dconst.Length - 2);
            }
            int i = 0;
            for (int n_out = 0; n_out < n_in; n_out++) {
                double phi = coord[n_out, 1];
                // Longitude is taken relative to the central meridian and passed through
                // PeMath.delta before scaling.
                lampp = PeMath.delta(coord[n_out, 0] - clam0);
                if (PeMacros.PE_SPHERE(e)) {
                    // At ±π/2 (as judged by PE_EQ), tan(π/4+φ/2) is infinite or zero, so latitude
                    // is pulled to a value just under π/2 with the same sign, which gives a large
                    // but finite Y.
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi), 1.5707963267948966)) {
                        phi = PeMacros.PE_SGN(1.570796326794891, phi);
                    }
                    X = ko * lampp;
                    // Example on a sphere with phits 0 and semimajor 6378137: ko is 6378137; φ=0
                    // gives tan(π/4)=1 and Y=0, while φ=π/4 gives ln(tan(3π/8))≈0.8814 and
                    // Y≈5,621,500.
                    Y = ko * Math.Log(Math.Tan(0.78539816339744828 + (phi / 2.0)));
                } else {
                    if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi), 1.5707963267948966)) {
                        phi = PeMacros.PE_SGN(1.570796326794891, phi);
                    }
                    // On an ellipsoid, geodetic latitude is first converted to conformal latitude,
                    // and the spherical formula is then applied to that.
                    phipp = PeMath3.phi_to_chi_wconst(e, phi, eangle);
                    X = ko * lampp;
                    Y = ko * Math.Log(Math.Tan(0.78539816339744828 + (phipp / 2.0)));
                }
                coord[n_out, 0] = X;
                coord[n_out, 1] = Y;
                i++;
            }
            return i;
        }

        /// <summary>
        /// Reverses forward in place. Y goes through φ = π/2 − 2·atan(exp(−Y/ko)), the inverse of
        /// ln(tan(π/4+φ/2)); for example, Y=0 gives atan(1)=π/4 and φ=0. Returns the point count,
        /// or 0 when no constants could be obtained.
        /// </summary>
        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
            PeConstants kvalues = null;
            double semimajor = 0.0;
            double e = 0.0;
            double phi = 0.0;
            double clam = 0.0;
            double lamp = 0.0;
            double X = 0.0;
            double Y = 0.0;
            double ko = 0.0;
            double phipp = 0.0;
            double[] eangle = null;
            semimajor = sph[0];
            e = sph[1];
            clam = parm[2];
            if (dconst == null) {
                kvalues = constants(sph, parm);
                if (kvalues == null) {
                    return 0;
                }
                dconst = kvalues.getDvals();
                iconst = kvalues.getIvals();
            }
            double dclam0 = dconst[0];
            ko = dconst[1];
            if (!PeMacros.PE_SPHERE(e)) {
                eangle = new double[dconst.Length - 2];
                Array.Copy(dconst, 2, eangle, 0, dconst.Length - 2);
            }
            int i = 0;
            for (int n_out = 0; n_out < n_in; n_out++) {
                X = coord[n_out, 0];
                Y = coord[n_out, 1];
                if (PeMacros.PE_SPHERE(e)) {
                    phi = 1.5707963267948966 - (2.0 * Math.Atan(Math.Exp(-Y / ko)));
                    lamp = X / ko;
                } else {
                    phipp = 1.5707963267948966 - (2.0 * Math.Atan(Math.Exp(-Y / ko)));
                    // On an ellipsoid, that result is conformal latitude and is turned back into
                    // geodetic latitude using the same series constants.
                    phi = PeMath3.chi_to_phi_wconst(e, phipp, eangle);
                    lamp = X / ko;
                }
                // Both inputs were already read into X and Y, so overwriting the columns in this
                // order loses nothing.
                coord[n_out, 1] = phi;
                // The central meridian is added back before PeMath.delta, mirroring the
                // subtraction in forward.
                coord[n_out, 0] = PeMath.delta(lamp + clam);
                i++;
            }
            return i;
        }

        /// <summary>
        /// Builds the constants from the semimajor axis sph[0], e in sph[1] and the standard
        /// parallel parm[3]. ivals records the two array lengths.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm) {
            PeConstants kvalues = new PeConstants();
            double semimajor = sph[0];
            double e = sph[1];
            double phits = parm[3];
            int nivals = 2;
            // A sphere needs only the two scale values; an ellipsoid adds 18 series slots for a
            // total of 20.
            int ndvals = PeMacros.PE_SPHERE(e) ? 2 : 0x14;
            kvalues.ivals = new int[nivals];
            kvalues.dvals = new double[ndvals];
            kvalues.ivals[0] = nivals;
            kvalues.ivals[1] = ndvals;
            // Example on a sphere with phits π/3: dvals[0]=0.5, and with semimajor 6378137,
            // dvals[1]=3189068.5, which halves both X and Y compared with phits 0.
            double dvalue2 = PeMacros.PE_SPHERE(e) ? Math.Cos(phits) : (Math.Cos(phits) / PeMath.w(e, phits));
            double dvalue3 = semimajor * dvalue2;
            kvalues.dvals[0] = dvalue2;
            kvalues.dvals[1] = dvalue3;
            if (!PeMacros.PE_SPHERE(e)) {
                double[] temp = new double[kvalues.dvals.Length - 2];
                // The series is filled into a scratch array and then copied to offset 2, which is
                // exactly where forward and inverse copy it back out.
                PeMath3.chi_conformal_constants(e, temp, 0);
                Array.Copy(temp, 0, kvalues.dvals, 2, temp.Length);
            }
            return kvalues;
        }
    }
}
