/*
 * Implements two map projections as forward and inverse transforms that overwrite the rows of
 * coord in place, each published through a static vector entry pairing the routines with an
 * optional setup function. The Hotine variant wraps PePrjHotineAzimuth: it builds the constant
 * arrays when none are passed, runs the azimuth projection and then rotates the result, while its
 * inverse undoes the rotation before calling the azimuth inverse. Eckert II needs only sph[0] and
 * the central meridian parm[2], so it registers no setup function.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  internal class PePrjHotineObliqueMercatorAzimuthNaturalOrigin
  {
    #region Methods implementation

    internal static int forward(double[] sph, double[] parm, int n_in,
                                double[,] coord, int[] iconst,
                                double[] dconst)
    {
      PeConstants k = null;

      // Callers may pass precomputed arrays; when dconst is null they are built here and handed on
      // to PePrjHotineAzimuth so it need not rebuild them. A null constants object means setup
      // failed, and zero points are reported.
      if (dconst == null)
      {
        k = constants(sph, parm);
        if (k == null)
          return (0);

        dconst = k.getDvals();
        iconst = k.getIvals();
      }

      double x, y, dx, dy;
      double hs;
      double u_cos;
      int tick;
      int n;

      hs = dconst[5];
      u_cos = dconst[6];

      // The azimuth projection fills coord first, then the loop applies the matrix [u_cos hs; -hs
      // u_cos] to each point. The returned count comes from this call, yet all n_in rows are
      // rotated.
      tick = PePrjHotineAzimuth.forward(sph, parm, n_in, coord, iconst, dconst);

      for (n = 0; n < n_in; n++)
      {
        dx = coord[n, 0];
        dy = coord[n, 1];
        x = dx*u_cos + dy*hs;
        y = dy*u_cos - dx*hs;

        coord[n, 0] = x;
        coord[n, 1] = y;
      }
      return (tick);
    }

    internal static int inverse(double[] sph, double[] parm, int n_in,
                                double[,] coord, int[] iconst,
                                double[] dconst)
    {
      PeConstants k = null;

      if (dconst == null)
      {
        k = constants(sph, parm);
        if (k == null)
          return (0);

        dconst = k.getDvals();
        iconst = k.getIvals();
      }

      double x, y, dx, dy;
      double hs;
      double u_cos;
      int n;

      hs = dconst[5];
      u_cos = dconst[6];

      for (n = 0; n < n_in; n++)
      {
        dx = coord[n, 0];
        dy = coord[n, 1];
        // Transpose of the forward matrix, applied before the azimuth inverse so the steps run in
        // reverse order; the two cancel when hs² + u_cos² = 1.
        x = dx*u_cos - dy*hs;
        y = dy*u_cos + dx*hs;

        coord[n, 0] = x;
        coord[n, 1] = y;
      }

      int tick = PePrjHotineAzimuth.inverse(sph, parm, n_in, coord, iconst, dconst);

      return (tick);
    }

    internal static PeConstants constants(double[] sph, double[] parm)
    {
      return PePrjHotineAzimuth.constants(sph, parm);
    }

    #endregion

    #region Variables

    /// <summary>
    /// Registry entry tying the forward, inverse and constants delegates to this projection's code
    /// and name.
    /// </summary>
    internal static PeProjListEntry vector
        = new PeProjListEntry(43036, // prj code
                    "ESRI", // authority
                    "10.1.0", // authority version
                    "Hotine_Oblique_Mercator_Azimuth_Natural_Origin",
                    new PeProjectionFunction(forward), // Point(s) to forward projection function
                    new PeProjectionFunction(inverse), // Point(s) to inverse projection function
                    new PePCSConstFunction(constants));  // Initialization function

    #endregion
  }

  internal class PePrjEckertII
  {
    #region Constants

    const double ECKII1 = 4.3416075273496055;
    const double ECKII2 = 1.4472025091165353;

    #endregion

    #region Methods implementation

    internal static int forward(double[] sph, double[] parm, int n_in,
                                double[,] coord, int[] iconst,
                                double[] dconst)
    {
      double a = sph[0];
      double lon_cent = parm[2];
      double dlon, dlat, x, y, temp;

      double a_etsqrt = a*2.0;
      double a_ets_etel = a*ECKII2;

      int i;
      int tick = 0;
      for (i = 0; i < n_in; i++)
      {
        dlat = coord[i, 1];
        dlon = PeMath.delta(coord[i, 0] - lon_cent);

        // temp runs from 2 at the equator down to 1 when |dlat| is π/2, so |y| grows from 0 to
        // a*ECKII2; at dlat = 0, y = 0 and x = 4a*dlon/ECKII1.
        temp = Math.Sqrt(4.0 - 3.0*Math.Sin(PeMacros.PE_ABS(dlat)));
        x = a_etsqrt*temp*dlon/ECKII1;
        y = a_ets_etel*PeMacros.PE_SGN((2.0 - temp), dlat);

        coord[i, 0] = x;
        coord[i, 1] = y;
        tick++;
      }

      return (tick);
    }

    internal static int inverse(double[] sph, double[] parm, int n_in,
                                double[,] coord, int[] iconst,
                                double[] dconst)
    {
      double a = sph[0];
      double lon_cent = parm[2];
      double lon, lat, x, y, temp, tempa, ydash;

      double a_etsqrt = a*2.0;
      double a_ets_etel = a*ECKII2;

      int i;
      int tick = 0;
      for (i = 0; i < n_in; i++)
      {
        x = coord[i, 0];
        y = coord[i, 1];
        // Reverses the forward steps: |y|/(a*ECKII2) gives 2 - temp, and (4 - temp²)/3 gives
        // sin|lat|, clamped to [-1, 1] so rounding cannot push Math.Asin out of range; the sign of
        // y restores the hemisphere.
        ydash = PeMacros.PE_ABS(y)/a_ets_etel;
        temp = 2.0 - ydash;
        tempa = (4.0 - temp*temp)/3.0;
        tempa = PeMacros.PE_ABS(tempa) <= 1.0 ? tempa : (tempa > 0 ? 1 : -1);
        lat = y >= 0.0 ? Math.Asin(tempa) : -Math.Asin(tempa);
        lon = ECKII1*x/(a_etsqrt*temp);

        coord[i, 0] = PeMath.delta(lon + lon_cent);
        coord[i, 1] = lat;
        tick++;
      }

      return (tick);
    }

    #endregion

    #region Variables

    /// <summary>
    /// No initialization function is needed because forward and inverse never read iconst or
    /// dconst.
    /// </summary>
    internal static PeProjListEntry vector
        = new PeProjListEntry(43014, // prj code
                    "ESRI", // authority
                    "10.1.0", // authority version
                    "Eckert_II",
                    new PeProjectionFunction(forward), // Point(s) to forward projection function
                    new PeProjectionFunction(inverse), // Point(s) to inverse projection function
                    null);  // Initialization function

    #endregion
  }
}
