/*
 * Oblique Mercator variant that rotates the output of PePrjHotineTwoPoint. forward converts with
 * it and then rotates each (x, y) using dconst[5] and dconst[6] as sine and cosine. inverse
 * applies the transposed rotation first and then calls the inner inverse. Unlike the
 * azimuth-center variant, no origin shift is applied.
 */
namespace ESRI.ArcGIS.PE
{
    class PePrjHotineObliqueMercatorTwoPointNaturalOrigin
	{
        /// <summary>
        /// Registration entry that binds this projection's code and name to the functions below.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(
    43025,
    "ESRI", "10.1.0",
    "Hotine_Oblique_Mercator_Two_Point_Natural_Origin",
    new PeProjectionFunction(forward),
    new PeProjectionFunction(inverse),
    new PePCSConstFunction(constants));

        internal static int forward(double[] sph,
                                   double[] parm,
                                   int n_in,
                                   double[,] coord,
                                   int[] iconst,
                                   double[] dconst)
        {
            PeConstants ziob_const = null;

            // Constants are computed on demand when the caller passes none; if that fails, 0
            // points are reported.
            if (dconst == null)
            {
                ziob_const = constants(sph, parm);
                if (ziob_const == null)
                    return 0;
                dconst = ziob_const.getDvals();
                iconst = ziob_const.getIvals();
            }

            double x, y, w;
            double cosang, sinang, sincos;
            int n;

            sinang = dconst[5];
            cosang = dconst[6];
            // Only the sine and cosine are read here, so PePrjHotineTwoPoint's constants must
            // place them at indices 5 and 6.
            n = PePrjHotineTwoPoint.forward(sph, parm, n_in, coord, iconst, dconst);
            for (int i = 0; i < n_in; i++)
            {
                w = coord[i, 0];
                y = coord[i, 1];
                // Rotates by the stored angle; with sin 0 and cos 1, points pass through
                // unchanged.
                x = w * cosang + y * sinang;
                sincos = y * cosang - w * sinang;
                coord[i, 0] = x;
                coord[i, 1] = sincos;
            }
            return n;
        }

        internal static int inverse(double[] sph,
                               double[] parm,
                               int n_in,
                               double[,] coord,
                               int[] iconst,
                               double[] dconst)
        {
            PeConstants ziob_const = null;

            if (dconst == null)
            {
                ziob_const = constants(sph, parm);
                if (ziob_const == null)
                    return 0;
                dconst = ziob_const.getDvals();
                iconst = ziob_const.getIvals();
            }

            double x, y, u, v;
            double cosang, sinang;
            int n;

            sinang = dconst[5];
            cosang = dconst[6];
            for (int i = 0; i < n_in; i++)
            {
                u = coord[i, 0];
                v = coord[i, 1];
                // The inverse rotation must run before the inner inverse, mirroring forward's
                // order.
                x = u * cosang - v * sinang;
                y = v * cosang + u * sinang;
                coord[i, 0] = x;
                coord[i, 1] = y;
            }
            n = PePrjHotineTwoPoint.inverse(sph, parm, n_in, coord, iconst, dconst);
            return n;
        }

        // Same as PePrjHotineTwoPoint
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            return PePrjHotineTwoPoint.constants(sph, parm);
        }
    }
}
