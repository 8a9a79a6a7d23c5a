/*
 * Miller cylindrical projection on an auxiliary sphere. A spherical input goes straight to
 * PePrjMillerCylindrical. For an ellipsoid, parm[12] picks the sphere radius: 0 uses a, 1 uses
 * a·sqrt(1 − es), 2 uses the authalic radius, and 3 uses the authalic radius and also converts
 * latitudes to and from authalic latitudes around the spherical call. constants allocates
 * coefficients only for that last case, and forward and inverse share them through dconst.
 */
using System;

namespace ESRI.ArcGIS.PE
{

    class PePrjMillerCylindricalAuxiliarySphere
    {
        internal static PeProjListEntry vector = new PeProjListEntry(
    43103,
    "ESRI", "10.1.0",
    "Miller_Cylindrical_Auxiliary_Sphere",
    new PeProjectionFunction(forward),
    new PeProjectionFunction(inverse),
    new PePCSConstFunction(constants));

        /// <summary>
        /// Returns the count reported by the spherical Miller call.
        /// </summary>
        internal static int forward(double[] sph,
                                    double[] parm,
                                    int n_in,
                                    double[,] coord,
                                    int[] iconst,
                                    double[] dconst)
        {

            PeConstants hob_const = null;
            double a,
                       es,
                       R;
            double[] en = null;
            int option;
            bool authalic = false;
            int i, n;
            double[] sphparm = new double[2];

            a = sph[0];
            es = sph[1];
            // Spherical input ignores the option and passes sph through unchanged.
            if (PeMacros.PE_SPHERE(es))
            {
                n = PePrjMillerCylindrical.forward(sph, parm, n_in, coord, iconst, dconst);
            }
            else
            {
                // Adding 0.001 before truncation turns a stored 2.9996 into 3 rather than 2;
                // unlisted values fall back to radius a.
                option = (int)(parm[12] + 0.001);
                if (dconst == null)
                {
                    hob_const = constants(sph, parm);
                    if (hob_const == null)
                        return 0;

                    dconst = hob_const.getDvals();
                    iconst = hob_const.getIvals();
                }
                // en aliases dconst; when constants built it, it is non-null only for option 3,
                // the only case that reads it.
                en = dconst;

                switch (option)
                {
                    case 0: //use specified radius
                        R = a;
                        break;
                    case 1: // aspect factor
                        R = a * Math.Sqrt(1 - es);
                        break;
                    case 2: // use authalic
                        R = PeMath.auth_r(a, es);
                        break;
                    case 3: // use authalic and authalic lats
                        R = PeMath.auth_r(a, es);
                        authalic = true;
                        break;
                    default: //use specified radius
                        R = a;
                        break;
                }
                if (authalic)
                {
                    // Latitudes are replaced in place by authalic latitudes so the spherical call
                    // projects them directly.
                    for (i = 0; i < n_in; i++)  // convert to authalic lats
                    {
                        coord[i, 1] = PeMath3.phi_to_beta_wconst(es, coord[i, 1], en);
                    }
                }
                // A zero second element makes the inner call work on a sphere of radius R.
                sphparm[0] = R;
                sphparm[1] = 0;
                n = PePrjMillerCylindrical.forward(sphparm, parm, n_in, coord, iconst, dconst);

                // If the spherical call reports no points, the latitudes are converted back with
                // beta_to_phi_wconst.
                if (n == 0)
                {
                    if (authalic)
                    {
                        for (i = 0; i < n_in; i++)  // convert back to ellipsoidal lats
                        {
                            coord[i, 1] = PeMath3.beta_to_phi_wconst(es, coord[i, 1], en);
                        }
                    }
                }
            }

            return n;
        }
        /// <summary>
        /// Mirrors forward: projects back on the same sphere, then for option 3 turns the resulting
        /// authalic latitudes into ellipsoidal latitudes.
        /// </summary>
        internal static int inverse(double[] sph,
                                double[] parm,
                                int n_in,
                                double[,] coord,
                                int[] iconst,
                                double[] dconst)
        {
            PeConstants hob_const = null;
            double a,
                   es,
                   R;
            double[] en = null;
            int option;
            bool authalic = false;
            int i, n;
            double[] sphparm = new double[2];

            a = sph[0];
            es = sph[1];
            if (PeMacros.PE_SPHERE(es))
            {
                n = PePrjMillerCylindrical.inverse(sph, parm, n_in, coord, iconst, dconst);
            }
            else
            {
                option = (int)(parm[12] + 0.001);
                if (dconst == null)
                {
                    hob_const = constants(sph, parm);
                    if (hob_const == null)
                        return 0;

                    dconst = hob_const.getDvals();
                    iconst = hob_const.getIvals();
                }
                en = dconst;

                switch (option)
                {
                    case 0: //use specified radius
                        R = a;
                        break;
                    case 1: // aspect factor
                        R = a * Math.Sqrt(1 - es);
                        break;
                    case 2: // use authalic
                        R = PeMath.auth_r(a, es);
                        break;
                    case 3: // use authalic and authalic lats
                        R = PeMath.auth_r(a, es);
                        authalic = true;
                        break;
                    default: //use specified radius
                        R = a;
                        break;
                }

                sphparm[0] = R;
                sphparm[1] = 0;
                n = PePrjMillerCylindrical.inverse(sphparm, parm, n_in, coord, iconst, dconst);

                // Latitudes are converted only when the inner inverse reports points.
                if (n != 0)
                {
                    if (authalic)
                    {
                        for (i = 0; i < n_in; i++)  // convert back to ellipsoidal lats
                        {
                            coord[i, 1] = PeMath3.beta_to_phi_wconst(es, coord[i, 1], en);
                        }
                    }
                }
            }
            return n;
        }

        /// <summary>
        /// is_spheroid is the length of the double array: 18 for an ellipsoid with option 3 and 0
        /// otherwise. When it is 0, both arrays stay null but a PeConstants object is still
        /// returned.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            int[] ivals = null;
            double[] dvals = null;
            double es;
            double[] en = null;
            int option;
            int is_spheroid, len_int;

            es = sph[1];
            option = (int)(parm[12] + 0.001);

            if (PeMacros.PE_SPHERE(es))
                is_spheroid = 0;
            else
            {
                switch (option)
                {
                    case 3: // use authalic and authalic lats
                        is_spheroid = 18;
                        break;
                    default:
                        is_spheroid = 0;
                        break;
                }
            }
            if (is_spheroid > 0)
            {
                len_int = 2;
                ivals = new int[len_int];
                dvals = new double[is_spheroid];
                if ((ivals == null) || (dvals == null))
                    return null;

                // ivals records the two array lengths, as the other projections' constants do.
                ivals[0] = len_int;
                ivals[1] = is_spheroid;


                switch (option)
                {
                    case 3: // use authalic and authalic lats
                        en = dvals;
                        // Fills the 18 coefficients used by phi_to_beta_wconst and
                        // beta_to_phi_wconst in forward and inverse.
                        PeMath3.beta_authalic_constants(es, en, 0);
                        break;
                }

            }
            PeConstants ret = new PeConstants();

            ret.ivals = ivals;
            ret.dvals = dvals;

            return ret;
        }
    }
}
