/*
 * Wraps the Hotine projection with a plane rotation of the projected coordinates. Forward runs the
 * Hotine forward transform and then rotates every point, while inverse first undoes that rotation
 * and then runs the Hotine inverse. Both directions share the Hotine constants, and when no
 * precomputed constants are passed they build them and return 0 if that fails.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  internal class PePrjRectifiedSkewOrthomorphicNaturalOrigin
  {
    internal static PeProjListEntry vector =
      new PeProjListEntry(43053, "ESRI", "10.1.0", "Rectified_Skew_Orthomorphic_Natural_Origin",
                          new PeProjectionFunction(forward),
                          new PeProjectionFunction(inverse),
                          new PePCSConstFunction(constants));
    internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
    {
      PeConstants P = null;
      if (dconst == null)
      {
        P = constants(sph, parm);
        if (P == null)
        {
          return 0;
        }
        dconst = P.getDvals();
        iconst = P.getIvals();
      }

      double x, y, xx, yy;
      double cosgam = dconst[3];
      double singam = dconst[4];

      double c, s, r;
      int i;
      // Projection runs first, then the rotation below is applied to all n_in rows of coord; n is
      // the count the Hotine step reports.
      int n = PePrjHotineAzimuth.forward(sph, parm, n_in, coord, iconst, dconst);

      r = parm[14];
      // When the angle's magnitude matches 4π, the stored dconst[4] and dconst[3] replace cosine
      // and sine. Otherwise the angle itself is used, with cosine forced to exactly 0 at ±π/2
      // because Math.Cos leaves a small residue there.
      if (PeMacros.PE_EQ(PeMacros.PE_ABS(r), System.Math.PI * 4))
      {
        c = singam;
        s = cosgam;
      }
      else
      {
        c = PeMacros.PE_ABS(r) == (System.Math.PI / 2) ? 0 : System.Math.Cos(r);
        s = System.Math.Sin(r);
      }

      for (i = 0; i < n_in; ++i)
      {
        y = coord[i, 0];
        x = coord[i, 1];

        // Column 0 is read as y and column 1 as x; with r = 0, c = 1 and s = 0, so points are
        // unchanged.
        xx = y * c + x * s;
        yy = x * c - y * s;
        coord[i, 0] = xx;
        coord[i, 1] = yy;
      }
      return n;
    }

    internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
    {

      PeConstants P = null;
      if (dconst == null)
      {
        P = constants(sph, parm);
        if (P == null)
        {
          return 0;
        }
        dconst = P.getDvals();
        iconst = P.getIvals();
      }

      double x, y, xx, yy;
      double cosgam = dconst[3];
      double singam = dconst[4];
      double c, s, r;
      int i;

      r = parm[14];
      if (PeMacros.PE_EQ(PeMacros.PE_ABS(r), System.Math.PI * 4))
      {
        c = singam;
        s = cosgam;
      }
      else
      {
        c = PeMacros.PE_ABS(r) == (System.Math.PI / 2) ? 0 : System.Math.Cos(r);
        s = System.Math.Sin(r);
      }
      for (i = 0; i < n_in; ++i)
      {
        xx = coord[i, 0];
        yy = coord[i, 1];
        // This reverses the forward rotation when c² + s² = 1, so forward followed by inverse
        // restores both columns.
        x = xx * c - yy * s;
        y = yy * c + xx * s;
        coord[i, 0] = x;
        coord[i, 1] = y;
      }
      // The rotation is undone before the Hotine inverse, the reverse of forward's order.
      int n = PePrjHotineAzimuth.inverse(sph, parm, n_in, coord, iconst, dconst);
      return n;
    }

    internal static PeConstants constants(double[] sph, double[] parm)
    {
      return PePrjHotineAzimuth.constants(sph, parm);
    }

  }
}
