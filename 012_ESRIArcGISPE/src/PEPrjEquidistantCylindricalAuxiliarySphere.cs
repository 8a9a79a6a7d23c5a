/*
 * Projects with the equidistant cylindrical code onto a sphere whose radius depends on parm[12]
 * when the input is an ellipsoid; a true sphere is passed straight through. forward and inverse
 * choose the radius with the same switch. They then call PePrjEquidistantCylindrical with a
 * two-element array that holds that radius and a zero second value. For type 3, latitudes go
 * through phi_to_beta_wconst before projecting and through beta_to_phi_wconst after inverting.
 * constants supplies the 18 values those conversions need, and only for type 3.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PePrjEquidistantCylindricalAuxiliarySphere
    {
        /// <summary>
        /// Binds code 43102 and this projection name to the three methods below.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(43102, "ESRI", "10.1.0", "Equidistant_Cylindrical_Auxiliary_Sphere", new PeProjectionFunction(PePrjEquidistantCylindricalAuxiliarySphere.forward), new PeProjectionFunction(PePrjEquidistantCylindricalAuxiliarySphere.inverse), new PePCSConstFunction(PePrjEquidistantCylindricalAuxiliarySphere.constants));

        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants peConstants = null;
            double semiMajor = sph[0];
            double e2 = sph[1];
            int result;
            // A sphere needs no radius choice or latitude conversion, so every argument goes to
            // the inner projection unchanged.
            if (PeMacros.PE_SPHERE(e2))
            {
                result = PePrjEquidistantCylindrical.forward(sph, parm, n_in, coord, iconst, dconst);
                return result;
            }
            // parm[12] is a double. Adding 0.001 before truncating turns a value such as 2.9999999
            // into 3 rather than 2.
            int sphereType = (int)(parm[12] + 0.001);
            if (dconst == null)
            {
                peConstants = PePrjEquidistantCylindricalAuxiliarySphere.constants(sph, parm);
                if (peConstants == null)
                {
                    result = 0;
                    return result;
                }
                dconst = peConstants.getDvals();
                iconst = peConstants.getIvals();
            }
            // constants fills dconst only for type 3, so for other types this may be null; it is
            // read only on the type 3 path.
            double[] betaConst = dconst;
            double radius = 0.0;
            bool useAuthalicLat = false;
            int i;
            int count;
            // Type 0 and any unknown value use the semi-major axis. Type 1 uses a·sqrt(1-e2),
            // which is about 0.99665·a for e2 = 0.00669438. Types 2 and 3 use auth_r.
            switch (sphereType)
            {
                case 0:
                    radius = semiMajor;
                    break;
                case 1:
                    radius = semiMajor * System.Math.Sqrt(1.0 - e2);
                    break;
                case 2:
                    radius = PeMath.auth_r(semiMajor, e2);
                    break;
                case 3:
                    radius = PeMath.auth_r(semiMajor, e2);
                    // The converted latitude is written back into the caller's parm array.
                    parm[3] = PeMath3.phi_to_beta_wconst(e2, parm[3], betaConst);
                    useAuthalicLat = true;
                    break;
                default:
                    radius = semiMajor;
                    break;
            }
            if (useAuthalicLat)
            {
                // Latitudes are converted in place, so the inner projection sees the converted
                // values.
                for (i = 0; i < n_in; i++)
                {
                    coord[i, 1] = PeMath3.phi_to_beta_wconst(e2, coord[i, 1], betaConst);
                }
            }
            // A new array leaves sphere[1] at 0, so the inner call takes its spherical path with
            // the chosen radius.
            double[] sphere = new double[2];
            sphere[0] = radius;
            count = PePrjEquidistantCylindrical.forward(sphere, parm, n_in, coord, iconst, dconst);
            // If the inner call reports no points, the latitudes converted above are turned back
            // so that coord returns to its input values.
            if (count == 0)
            {
                if (useAuthalicLat)
                {
                    for (i = 0; i < n_in; i++)
                    {
                        coord[i, 1] = PeMath3.beta_to_phi_wconst(e2, coord[i, 1], betaConst);
                    }
                }
            }
            result = count;
            return result;
        }

        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            PeConstants peConstants = null;
            double semiMajor = sph[0];
            double e2 = sph[1];
            int result;
            if (PeMacros.PE_SPHERE(e2))
            {
                result = PePrjEquidistantCylindrical.inverse(sph, parm, n_in, coord, iconst, dconst);
                return result;
            }
            int sphereType = (int)(parm[12] + 0.001);
            if (dconst == null)
            {
                peConstants = PePrjEquidistantCylindricalAuxiliarySphere.constants(sph, parm);
                if (peConstants == null)
                {
                    result = 0;
                    return result;
                }
                dconst = peConstants.getDvals();
                iconst = peConstants.getIvals();
            }
            double[] betaConst = dconst;
            double radius = 0.0;
            bool useAuthalicLat = false;
            switch (sphereType)
            {
                case 0:
                    radius = semiMajor;
                    break;
                case 1:
                    radius = semiMajor * System.Math.Sqrt(1.0 - e2);
                    break;
                case 2:
                    radius = PeMath.auth_r(semiMajor, e2);
                    break;
                case 3:
                    radius = PeMath.auth_r(semiMajor, e2);
                    parm[3] = PeMath3.phi_to_beta_wconst(e2, parm[3], betaConst);
                    useAuthalicLat = true;
                    break;
                default:
                    radius = semiMajor;
                    break;
            }
            double[] sphere = new double[2];
            sphere[0] = radius;
            int count = PePrjEquidistantCylindrical.inverse(sphere, parm, n_in, coord, iconst, dconst);
            // Only a nonzero count has its latitudes turned back through beta_to_phi_wconst; on a
            // zero count, coord stays as the inner call left it.
            if (count != 0 && useAuthalicLat)
            {
                for (int i = 0; i < n_in; i++)
                {
                    coord[i, 1] = PeMath3.beta_to_phi_wconst(e2, coord[i, 1], betaConst);
                }
            }
            result = count;
            return result;
        }

        /// <summary>
        /// dvalCount is 18 only for an ellipsoid with type 3. Every other case returns a non-null
        /// object whose two arrays are null, so the null checks in forward and inverse pass.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            PeConstants peConstants = null;
            int[] ivals = null;
            double[] dvals = null;
            double e2 = sph[1];
            int sphereType = (int)(parm[12] + 0.001);
            int dvalCount;
            if (PeMacros.PE_SPHERE(e2))
            {
                dvalCount = 0;
            }
            else
            {
                if (sphereType == 3)
                {
                    dvalCount = 18;
                }
                else
                {
                    dvalCount = 0;
                }
            }
            if (dvalCount > 0)
            {
                int ivalCount = 2;
                ivals = new int[ivalCount];
                dvals = new double[dvalCount];
                if (ivals == null || dvals == null)
                {
                    peConstants = null;
                    return peConstants;
                }
                ivals[0] = ivalCount;
                ivals[1] = dvalCount;
                if (sphereType == 3)
                {
                    // Fills all 18 slots from index 0, which is the layout both directions use as
                    // betaConst.
                    PeMath3.beta_authalic_constants(e2, dvals, 0);
                }
            }
            peConstants = new PeConstants();
            peConstants.ivals = ivals;
            peConstants.dvals = dvals;
            return peConstants;
        }
    }
}
