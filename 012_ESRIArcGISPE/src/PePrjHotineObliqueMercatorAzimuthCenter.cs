/*
 * Oblique Mercator variant whose output is measured from the center point and turned by the
 * azimuth. forward calls PePrjHotineAzimuth.forward, subtracts the center offset dconst[7] from y,
 * then rotates using dconst[5] and dconst[6]. inverse undoes the rotation and then the shift
 * before calling PePrjHotineAzimuth.inverse. Both build constants when the caller passes none.
 */
namespace ESRI.ArcGIS.PE
{
class PePrjHotineObliqueMercatorAzimuthCenter
    {
        /// <summary>
        /// Registration entry that binds this projection's code and name to the three functions
        /// below.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(
    43037,
    "ESRI", "10.1.0",
    "Hotine_Oblique_Mercator_Azimuth_Center",
    new PeProjectionFunction(forward),
    new PeProjectionFunction(inverse),
    new PePCSConstFunction(constants));

        const double PHI_DELTA = 2e-07;

        internal static int forward(double[] sph,
                                double[] parm,
                                int n_in,
                                double[,] coord,
                                int[] iconst,
                                double[] dconst)
        {
            PeConstants ziob_const = null;

            // With no precomputed constants, they are built for this call only; a null result
            // converts no points.
            if (dconst == null)
            {
                ziob_const = constants(sph, parm);
                if (ziob_const == null)
                    return 0;
                dconst = ziob_const.getDvals();
                iconst = ziob_const.getIvals();
            }

            double x, y, xx, yy;
            double cosang, sinang, deltax;
            int n;

            sinang = dconst[5];
            cosang = dconst[6];
            deltax = dconst[7];
            n = PePrjHotineAzimuth.forward(sph, parm, n_in, coord, iconst, dconst);
            for (int i = 0; i < n_in; i++)
            {
                xx = coord[i, 0];
                yy = coord[i, 1];
                // Shifts to the center, then rotates; for example, azimuth 90° (sin 1, cos 0)
                // turns (xx, yy) into (yy, −xx).
                yy -= deltax;
                x = xx * cosang + yy * sinang;
                y = yy * cosang - xx * sinang;
                coord[i, 0] = x;
                coord[i, 1] = y;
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

            double x, y, xx, yy;
            double cosang, sinang, deltax;
            int n;

            sinang = dconst[5];
            cosang = dconst[6];
            deltax = dconst[7];
            for (int i = 0; i < n_in; i++)
            {
                xx = coord[i, 0];
                yy = coord[i, 1];
                // Applies the transposed rotation and then adds the offset back, reversing forward
                // step for step so the inner inverse sees unshifted coordinates.
                x = xx * cosang - yy * sinang;
                y = yy * cosang + xx * sinang;
                y += deltax;
                coord[i, 0] = x;
                coord[i, 1] = y;
            }
            n = PePrjHotineAzimuth.inverse(sph, parm, n_in, coord, iconst, dconst);
            return n;
        }

        // Same as PePrjHotineAzimuth
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            // These shared constants supply the dvals 5–7 read above as well as the layout the
            // inner methods expect.
            return PePrjHotineAzimuth.constants(sph, parm);
        }
    }
}
