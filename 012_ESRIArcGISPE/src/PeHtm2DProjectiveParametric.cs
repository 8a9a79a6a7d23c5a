/*
 * Implements an eight-coefficient planar projective transformation as a registered method. forward
 * maps each point through the matrix and divides by its third row, inverse applies the adjugate of
 * the same matrix, and array supplies identity coefficients. Both directions read a_1..a_8 from
 * values[0..7], overwrite the first two columns of the first n_in rows of coord in place, and
 * return the number of points transformed.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    /*******************************************************************

       2D_Projective_Parametric Projective Transform

       A (3x3) projective transformation matrix with 8 parameters where:

          \lambda*v'_1 = a_1*v_1 + a_2*v_2 + a_3
          \lambda*v'_2 = a_4*v_1 + a_5*v_2 + a_6
          \lambda*v'_3 = a_7*v_1 + a_8*v_2 + 1.0

    *********************************************************************/

    internal class PeHtm2DProjectiveParametric
    {
        /// <summary>
        /// This registration entry ties the method's numeric identifier, authority strings and name
        /// to its forward, inverse and default-coefficient functions.
        /// </summary>
        internal static PeHTMethListEntry vector = new PeHTMethListEntry(119625,
          "ESRI","10.1.0",
         "2D_Projective_Parametric",
          new PeHTMethodFunction(forward),
          new PeHTMethodFunction(inverse),
          new PeHTMethodArrayFunction(array));

        internal static int forward(int num_values,
                                    double[] values,
                                    int n_in,
                                    double[,] coord)
        {
            double a = values[0];
            double b = values[1];
            double c = values[2];
            double d = values[3];
            double e = values[4];
            double f = values[5];
            double h = values[6];
            double i = values[7];
            double u, v, x, y, w;
            int j;
            int numxformed = 0;

            for (j = 0; j < n_in; ++j)
            {
                u = coord[j, 0];
                v = coord[j, 1];
                // w is the third homogeneous component, lambda, and dividing by it gives the
                // projected point; with the identity defaults, w = 1, so x = u and y = v.
                w = (h * u + i * v + 1.0);
                x = (a * u + b * v + c) / w;
                y = (d * u + e * v + f) / w;

                coord[j, 0] = x;
                coord[j, 1] = y;

                numxformed += 1;
            }

            return numxformed;
        }


        internal static int inverse(int num_values,
                                    double[] values,
                                    int n_in,
                                    double[,] coord)
        {
            /* inverse transformation matrix */
            /* aa_2 aa_5 aa_8
               aa_3 aa_6 aa_9
               aa_4 aa_7 aa_10 */

            double a = values[0];
            double b = values[1];
            double c = values[2];
            double d = values[3];
            double e = values[4];
            double f = values[5];
            double h = values[6];
            double i = values[7];

            double division_threshold = 0.0;
            double inv_div;
            double aa2, aa3, aa4, aa5, aa6, aa7, aa8, aa9, aa10;
            double u, v, x, y;
            double w;
            int j;
            int numxformed = 0;

            // aa2..aa10 are the adjugate of the matrix [[a,b,c],[d,e,f],[h,i,1]], read row by row.
            // The true inverse is this adjugate divided by the determinant, but that common factor
            // cancels in the x/w and y/w ratios, so no division by it is made.
            aa2 = e - f * i;
            aa3 = c * i - b;
            aa4 = b * f - c * e;
            aa5 = f * h - d;
            aa6 = a - c * h;
            aa7 = c * d - a * f;
            aa8 = d * i - e * h;
            aa9 = b * h - a * i;
            aa10 = a * e - b * d;

            // inv_div expands to the determinant of that matrix, which is 1 for the identity
            // defaults. Because the threshold is 0 and the test is written as not-greater, a zero
            // or NaN determinant returns 0 before any coordinate is changed.
            inv_div = aa4 * h + aa7 * i + aa10;
            if (!(PeMacros.PE_ABS(inv_div) > division_threshold))
                return 0;

            for (j = 0; j < n_in; ++j)
            {
                u = coord[j, 0];
                v = coord[j, 1];
                w = aa8 * u + aa9 * v + aa10;
                x = (aa2 * u + aa3 * v + aa4) / w;
                y = (aa5 * u + aa6 * v + aa7) / w;

                coord[j, 0] = x;
                coord[j, 1] = y;

                numxformed += 1;
            }

            return numxformed;
        }

        internal static PeArray array()
        {
            // This default transformation matrix defines a unit transformation
            PeArray parray = null;

            Int32 num_values = 8;
            double[] defaultvalues = new double[num_values];

            // Values 0 and 4 are a_1 and a_5, the diagonal; with every other coefficient 0,
            // forward and inverse leave points unchanged.
            defaultvalues[0] = defaultvalues[4] = 1.0;
            defaultvalues[1] = defaultvalues[2] = defaultvalues[3] = defaultvalues[5] = 0.0;
            defaultvalues[6] = defaultvalues[7] = 0.0;

            // The defaults are published as eight values under the name Coefficients.
            parray = PeArray.fromArgs("Coefficients", num_values, defaultvalues);
            return parray;

        }

    }

};
