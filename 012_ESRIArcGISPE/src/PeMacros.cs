/*
 * Provides static numeric helpers: min, max, abs and sign, tolerance-based comparisons of doubles,
 * and angle and unit conversions. Every comparison except PE_ZERO_EPS reduces to PE_EQ_EPS, which
 * widens the tolerance with the mean magnitude of its inputs. The forms without an eps argument
 * pass one fixed constant, which PE_SPHERE and PE_ZERO also use.
 */
namespace ESRI.ArcGIS.PE
{
  public class PeMacros
  {
    #region min, max, sgn, abs
    public static int PE_MIN(int a, int b)
    {
      return (a < b) ? a : b;
    }

    public static double PE_MIN(double a, double b)
    {
      // With a NaN input, a < b is false, so the second argument is returned: PE_MIN(NaN, 1) is 1
      // but PE_MIN(1, NaN) is NaN.
      return (a < b) ? a : b;
    }

    public static int PE_MAX(int a, int b)
    {
      return (a > b) ? a : b;
    }

    public static double PE_MAX(double a, double b)
    {
      return (a > b) ? a : b;
    }

    /// <summary>
    /// True when e2 is below the fixed tolerance; the conic code uses this test to choose its
    /// spherical formulas.
    /// </summary>
    public static bool PE_SPHERE(double e2)
    {
      return (e2 < 3.552713678800501e-15);
    }

    public static int PE_ABS(int a)
    {
        return (a >= 0) ? a : -a;
    }

    public static double PE_ABS(double a)
    {
        return (a >= 0) ? a : -a;
    }

    public static int PE_SGN(int a, int b)
    {
        // Returns |a| with the sign of b. A zero b, including −0.0, counts as positive, so
        // PE_SGN(1, 0.0) is 1.
        return (b >= 0) ? PE_ABS(a) : -PE_ABS(a);
    }

    public static double PE_SGN(double a, double b)
    {
        return (b >= 0) ? PE_ABS(a) : -PE_ABS(a);
    }

    public static int PE_SGN(int a, double b)
    {
        return (b >= 0) ? PE_ABS(a) : -PE_ABS(a);
    }
    #endregion
    #region eq, ne, le, lt, ge, gt, zero
    public static bool PE_EQ_EPS(double a, double b, double eps)
    {
      // The allowed gap is eps times one plus the mean magnitude. With eps = 1e-6, 100 and
      // 100.00005 differ by 5e-5, which is within about 1.01e-4, so they count as equal. Near
      // zero, the test becomes an absolute eps.
      return PE_ABS(a - b) <= eps * (1.0 + (PE_ABS(a) + PE_ABS(b))/2.0);
    }

    public static bool PE_EQ(double a, double b)
    {
        return PE_EQ_EPS(a, b, 3.552713678800501e-15);
    }

    public static bool PE_NE_EPS(double a, double b, double eps)
    {
        return !PE_EQ_EPS(a, b, eps);
    }

    
    public static bool PE_NE(double a, double b)
    {
        return !PE_EQ(a, b);
    }

    public static bool PE_LE_EPS(double a, double b, double eps)
    {
        return PE_EQ_EPS(a, b, eps) || a < b;
    }

    public static bool PE_LE(double a, double b)
    {
        return PE_LE_EPS(a, b, 3.552713678800501e-15);
    }

    public static bool PE_LT_EPS(double a, double b, double eps)
    {
        // LT is the negation of GE, so values within tolerance are neither LT nor GT, yet both LE
        // and GE.
        return !PE_GE_EPS(a, b, eps);
    }

    public static bool PE_LT(double a, double b)
    {
        return !PE_GE(a, b);
    }

    public static bool PE_GE_EPS(double a, double b, double eps)
    {
        return PE_EQ_EPS(a, b, eps) || a > b;
    }

    public static bool PE_GE(double a, double b)
    {
        return PE_GE_EPS(a, b, 3.552713678800501e-15);
    }

    public static bool PE_GT_EPS(double a, double b, double eps)
    {
        return !PE_LE_EPS(a, b, eps);
    }

    public static bool PE_GT(double a, double b)
    {
        return !PE_LE(a, b);
    }

    public static bool PE_ZERO_EPS(double a, double eps)
    {
        // Unlike PE_EQ_EPS, this tolerance is absolute and does not scale with magnitude.
        return PE_ABS(a) <= eps;
    }

    public static bool PE_ZERO(double a)
    {
        return PE_ZERO_EPS(a, 3.552713678800501e-15);
    }
    #endregion
    public static double PE_DD(double d, double m, double s)
    {
        // Degrees, minutes and seconds combine into decimal degrees: 10, 30, 36 gives 10 + 0.5 +
        // 0.01 = 10.51.
        return ((d) + ((m)/60.0) + ((s)/3600.0));
    }

    public static double PE_DEG_TO_RAD(double d)
    {
        return ((d)*0.017453292519943295);
    }

    public static double PE_RAD_TO_DEG(double d)
    {
        return ((d)*57.29577951308232);
    }

    public static double PE_MURAD_TO_SEC(double x)
    {
      return x * 1.0e-6 / 0.000004848136811095360; 
    }

    public static double PE_CENTSEC_TO_SEC(double x)
    {
      double factor = 0.3240000;
      double seconds = x * factor;
      return seconds;
    }

    public static int PE_TRANSFORM_REVERSE(int dir)
    {
      // 1 − dir swaps 0 and 1; other values map outside that pair, for example 2 gives −1.
      return (1 - dir);
    }
  }
}
