/*
 * Registers a six-coefficient planar affine transformation through one PeHTMethListEntry, with
 * forward and inverse routines and a builder for default coefficients. Both forward and inverse
 * read the coefficients A..F from values[0..5] and rewrite each (x, y) row of coord in place. Each
 * returns the number of rows converted. inverse applies the algebraic inverse of the matrix that
 * forward uses, so running one after the other restores the input.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeHtmAffineParametric
    {
        internal static PeHTMethListEntry vector = new PeHTMethListEntry
        (
           119624,
           "ESRI",
           "10.1.0",
           "Affine_Parametric"
           , forward
           , inverse
           , array
        );

        internal static int forward(int num_values, double[] values, int n_in, double[,] coord)
        {
            double A = values[0];
            double B = values[1];
            double C = values[2];
            double D = values[3];
            double E = values[4];
            double F = values[5];
            double x, y, xp, yp;
            int i;
            int n_out = 0;
            for (i = 0; i < n_in; i++)
            {
                x = coord[i, 0];
                y = coord[i, 1];
                xp = A * x + B * y + C;
                yp = D * x + E * y + F;
                coord[i, 0] = xp;
                coord[i, 1] = yp;
                n_out++;
            }
            return (n_out);
        }

        internal static int inverse(int num_values, double[] values, int n_in, double[,] coord)
        {
            double A = values[0];
            double B = values[1];
            double C = values[2];
            double D = values[3];
            double E = values[4];
            double F = values[5];
            // Determinant of the 2x2 part. Only an exactly zero value rejects the whole batch,
            // returning a count of 0 and leaving coord untouched.
            double det = A * E - B * D;
            if (PeMacros.PE_ABS(det) <= 0.0)
                return (0);

            // Inverse coefficients by Cramer's rule. With A=2, B=0, C=1, D=0, E=3, F=-1, det=6
            // gives a=0.5, b=0, c=-0.5, d=0, e=1/3, f=1/3, so forward's (1,1) to (3,2) maps back
            // to (1,1).
            double a = E / det;
            double b = -1.0 * B / det;
            double c = (B * F - C * E) / det;

            double d = -1.0 * D / det;
            double e = A / det;
            double f = (C * D - A * F) / det;

            double x, y, xp, yp;
            int i;
            int n_out = 0;
            for (i = 0; i < n_in; i++)
            {
                x = coord[i, 0];
                y = coord[i, 1];
                xp = a * x + b * y + c;
                yp = d * x + e * y + f;
                coord[i, 0] = xp;
                coord[i, 1] = yp;
                n_out++;
            }
            return (n_out);
        }

        internal static PeArray array()
        {
            PeArray arry = null;
            int num_args = 6;
            double[] values;

            values = new double[num_args];
            // The default is the identity: A=E=1 and B=C=D=F=0, so forward and inverse leave
            // points unchanged.
            values[0] = values[4] = 1.0;
            values[1] = values[2] = values[3] = values[5] = 0.0;

            arry = PeArray.fromArgs("Coefficients", num_args, values);

            return (arry);
        }

    }
}
