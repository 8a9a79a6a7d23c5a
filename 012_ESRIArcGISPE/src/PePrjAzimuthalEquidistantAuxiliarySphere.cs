/*
 * Projects between geographic coordinates and an azimuthal equidistant plane on an auxiliary
 * sphere, registered as entry 43132. On a sphere both directions hand straight to
 * PePrjAzimuthalEquidistant. On an ellipsoid, the type in parm[12] picks the auxiliary sphere's
 * radius, and for type 3 latitudes are converted with PeMath3 before the spherical projection and
 * back after it. constants builds the int array of two counts and the double array that both
 * directions read. The double array holds the sine and cosine of the origin latitude and, for type
 * 3, 18 conversion coefficients that forward and inverse copy out.
 */
using System;

namespace ESRI.ArcGIS.PE {
    internal class PePrjAzimuthalEquidistantAuxiliarySphere {
        internal static PeProjListEntry vector = new PeProjListEntry(43132,
            "ESRI",
            "10.1.0",
            "Azimuthal_Equidistant_Auxiliary_Sphere",
            new PeProjectionFunction(forward),
            new PeProjectionFunction(inverse),
            new PePCSConstFunction(constants));

        /// <summary>
        /// coord is replaced point by point. When dconst is null, it and iconst are built here with
        /// constants, and a null result makes the call return 0.
        /// </summary>
        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
            PeConstants rdconst = null;

            double a, e;
            a = sph[0];
            e = sph[1];
            int nc;
            if (PeMacros.PE_SPHERE(e)) {
                nc = PePrjAzimuthalEquidistant.forward(sph, parm, n_in, coord, iconst, dconst);
            }
            else {
                nc = 0;
                double[] sradp = null;

                // Adding 0.001 before truncation guards against values stored just under an
                // integer: 2.9995 gives 3, while 2.998 still gives 2.
                int ltype = (int)(parm[12] + 0.001);
                if (dconst == null) {
                    rdconst = constants(sph, parm);
                    if (rdconst == null)
                        return 0;
                    dconst = rdconst.getDvals();
                    iconst = rdconst.getIvals();
                }
                // With arrays from constants, everything after the sine and cosine slots is the
                // conversion table. For types other than 3 the table is empty and nsp is 0.
                int nsp = dconst.Length - 2;
                sradp = new double[nsp];
                System.Array.Copy(dconst, 2, sradp, 0, nsp);

                double rs;
                bool lcall = false;
                const int PePJ_NONE = 0;
                const int PePJ_NACTION = 1;
                const int PePJ_RADII_AUTH_PARM = 2;
                const int PePJ_RADII_AUTH_LATTITUDE = 3;
                switch (ltype) {
                    default:
                    // Unknown types fall through to type 0 and use the semi-major axis a as
                    // radius.
                    case PePJ_NONE:
                        rs = a;
                        break;
                    case PePJ_NACTION:
                        rs = a * Math.Sqrt(1.0 - e);
                        break;
                    case PePJ_RADII_AUTH_PARM:
                        rs = PeMath.auth_r(a, e);
                        break;
                    case PePJ_RADII_AUTH_LATTITUDE:
                        rs = PeMath.auth_r(a, e);
                        // Type 3 replaces parm[6] in the caller's array with its converted value.
                        // It also marks the input latitudes for conversion, so the origin and the
                        // points use the same kind of latitude.
                        parm[6] = PeMath3.phi_to_beta_wconst(e, parm[6], sradp);
                        lcall = true;
                        break;
                }
                if (lcall) {
                    for (int i = 0; i < n_in; i++)
                        coord[i, 1] = PeMath3.phi_to_beta_wconst(e, coord[i, 1], sradp);
                }
                // Eccentricity 0 describes a sphere of radius rs for the projection call.
                double[] psph = new double[2];
                psph[0] = rs;
                psph[1] = 0.0;
                nc = PePrjAzimuthalEquidistant.forward(psph, parm, n_in, coord, iconst, dconst);
                // A return of 0 means no point was projected, so converted latitudes are turned
                // back into geodetic ones to restore the caller's values.
                if (nc == 0) {
                    if (lcall) {
                        for (int i = 0; i < n_in; i++)
                            coord[i, 1] = PeMath3.beta_to_phi_wconst(e, coord[i, 1], sradp);
                    }
                }
            }
            return nc;
        }

        /// <summary>
        /// inverse mirrors forward's radius choice. For type 3 the latitudes returned by the
        /// spherical inverse are converted back with beta_to_phi_wconst, but only when some point
        /// came through.
        /// </summary>
        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
            PeConstants rdconst = null;

            double a, e;
            a = sph[0];
            e = sph[1];
            int nc;
            if (PeMacros.PE_SPHERE(e)) {
                nc = PePrjAzimuthalEquidistant.inverse(sph, parm, n_in, coord, iconst, dconst);
            }
            else {
                nc = 0;
                double[] sradp = null;
                int ltype = (int)(parm[12] + 0.001);
                if (dconst == null) {
                    rdconst = constants(sph, parm);
                    if (rdconst == null)
                        return 0;
                    dconst = rdconst.getDvals();
                    iconst = rdconst.getIvals();
                }
                int nsp = dconst.Length - 2;
                sradp = new double[nsp];
                System.Array.Copy(dconst, 2, sradp, 0, nsp);
                double rs;
                bool lcall = false;
                const int PePJ_NONE = 0;
                const int PePJ_NACTION = 1;
                const int PePJ_RADII_AUTH_PARM = 2;
                const int PePJ_RADII_AUTH_LATTITUDE = 3;
                switch (ltype) {
                    default:
                    case PePJ_NONE:
                        rs = a;
                        break;
                    case PePJ_NACTION:
                        rs = a * Math.Sqrt(1.0 - e);
                        break;
                    case PePJ_RADII_AUTH_PARM:
                        rs = PeMath.auth_r(a, e);
                        break;
                    case PePJ_RADII_AUTH_LATTITUDE:
                        rs = PeMath.auth_r(a, e);
                        parm[6] = PeMath3.phi_to_beta_wconst(e, parm[6], sradp);
                        lcall = true;
                        break;
                }
                double[] psph = new double[2];
                psph[0] = rs;
                psph[1] = 0.0;
                nc = PePrjAzimuthalEquidistant.inverse(psph, parm, n_in, coord, iconst, dconst);
                if (nc != 0) {
                    if (lcall) {
                        for (int i = 0; i < n_in; i++)
                            coord[i, 1] = PeMath3.beta_to_phi_wconst(e, coord[i, 1], sradp);
                    }
                }
            }
            return nc;
        }

        /// <summary>
        /// Returns an int array of length 2 holding the two counts, and a double array of length 2,
        /// or 20 for type 3 on an ellipsoid. The double array starts with the sine and cosine of
        /// parm[6], or for type 3 of its converted value, then holds the 18 coefficients.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm) {
            double[] dconst, sradp;
            int[] iconst;
            double e, alf1;
            int ltype;
            int nic, ndc = 2;
            sradp = null;
            e = sph[1];
            alf1 = parm[6];
            ltype = (int)(parm[12] + 0.001);
            if (PeMacros.PE_SPHERE(e))
                ndc = 2;
            else
                switch (ltype) {
                    default:
                        ndc = 2;
                        break;
                    case 3:
                        ndc = 2 + 18;
                        break;
                }
            nic = 2;
            iconst = new int[nic];
            dconst = new double[ndc];
            if (iconst == null || dconst == null)
                return null;
            iconst[0] = nic;
            iconst[1] = ndc;
            if (PeMacros.PE_SPHERE(e)) {
                dconst[0] = Math.Sin(alf1);
                dconst[1] = Math.Cos(alf1);
            }
            else
                switch (ltype) {
                    default:
                        dconst[0] = Math.Sin(alf1);
                        dconst[1] = Math.Cos(alf1);
                        break;
                    case 3:
                        sradp = new double[dconst.Length - 2];
                        // The coefficients are filled first because phi_to_beta_wconst reads them
                        // to convert the origin latitude.
                        PeMath3.beta_authalic_constants(e, sradp, 0);
                        double yph = PeMath3.phi_to_beta_wconst(e, alf1, sradp);
                        System.Array.Copy(sradp, 0, dconst, 2, sradp.Length);
                        dconst[0] = Math.Sin(yph);
                        dconst[1] = Math.Cos(yph);
                        break;
                }
            return new PeConstants() {
                ivals = iconst,
                dvals = dconst
            };
        }
    }
}
