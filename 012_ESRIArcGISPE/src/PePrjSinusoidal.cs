#if ! CORECLR 
using System;
using System.Runtime.InteropServices;
#endif


namespace ESRI.ArcGIS.PE
{
#if ! CORECLR 
  [ComVisible(false)]
#endif
  internal class PePrjSinusoidal
  {
    internal static PeProjListEntry vector = new PeProjListEntry(
      43008,
      "ESRI",
      "10.1.0",
      "Sinusoidal",                               /* projection name               */
      new PeProjectionFunction(forward),          /* projection forward func       */
      new PeProjectionFunction(inverse),          /* projection inverse func       */
      new PePCSConstFunction(constants));         /* projection constants func     */

    internal static int forward(double[] sph, double[] parm, int n_in,
      double[,] coord, int[] iconst, double[] dconst)
    {
      PeConstants ce = null;
      double lat;            /* Latitude                */
      double lam;            /* lon-lon0, normalized    */
      double x;              /* East coordinate         */
      double y;              /* North coordinate        */
      double lon_0;
      double a, es;
      double[] rconst = null;
      double me = 0;

      /* assign input parms to internal vars */
      a    = sph[0];	  /* Major axis of reference ellipsoid */
      es   = sph[1];    /* eccentricity squared */
      lon_0 = parm[2];  /* longitude of central meridian */

      if (dconst == null)
      {
        // Init constants if none given
        ce = constants(sph, parm);
        if (ce == null) return 0;
        dconst = ce.getDvals();
        iconst = ce.getIvals();
      }

      if (! PeMacros.PE_SPHERE(es))
      {
        // The first constant is the rectifying radius.
        // The rest are the rectifying latitude constants
        me = dconst[0];
        rconst = new double[dconst.Length-1];
        Array.Copy(dconst, 1, rconst, 0, rconst.Length);
      }

      // loop through all the points
      int icount = 0; 
      for (int ix = 0; ix < n_in; ++ix)
      {
        // get the lat/long in radians
        lat = coord[ix, 1];
        lam = PeMath.delta(coord[ix, 0] - lon_0);

        if (PeMacros.PE_SPHERE(es))
        {
          // Use spherical formulae for calculations.
          x = a * lam * Math.Cos (lat);
          y = a * lat;
        }
        else
        {
          // Use ellipsoidal formulae for calculations.
          x = PeMath.n(a, es, lat) * lam * Math.Cos(lat);
          y = me * PeMath3.phi_to_mu_wconst(es, lat, rconst);
        }

        coord[ix, 0] = x;
        coord[ix, 1] = y;
        ++icount;
      }
      return icount;
    }

    internal static int inverse(double[] sph, double[] parm, int n_in,
      double[,] coord, int[] iconst, double[] dconst)
    {
      PeConstants ce = null;
      double lon;                               /* Longitude               */
      double lat;                               /* Latitude                */
      double lam;                               /* lon-lon0, normalized    */
      double x;                                /* East coordinate         */
      double y;                                /* North coordinate        */
      double lon_0;
      double a, es;
      double[] rconst = null;
      double me = 0;
      double mu;

      /* assign input parms to internal vars */
      a    = sph[0];	  /* Major axis of reference ellipsoid */
      es   = sph[1];    /* eccentricity squared */
      lon_0 = parm[2];  /* longitude of central meridian */

      if (dconst == null)
      {
        // Init constants if none given
        ce = constants(sph, parm);
        if (ce == null) return 0;
        dconst = ce.getDvals();
        iconst = ce.getIvals();
      }

      if (! PeMacros.PE_SPHERE(es))
      {
        // The first constant is the rectifying radius.
        // The rest are the rectifying latitude constants
        me = dconst[0];
        rconst = new double[dconst.Length-1];
        Array.Copy(dconst, 1, rconst, 0, rconst.Length);
      }

      // loop through all the points
      /** Inverse projection */
      int icount = 0;           /* count of good results */
      for (int ix = 0; ix < n_in; ++ix)
      {
        x = coord[ix, 0];
        y = coord[ix, 1];

        if (PeMacros.PE_SPHERE(es))
        {
          // Use spherical formulae for calculations.
          lat = y / a;

          if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat), (PeDefs.PE_PI / 2.0)))
            lam = 0.0;
          else
            lam = (x / (a * Math.Cos(lat)));
        }
        else
        {
          // Use ellipsoidal formulae for calculations.
          mu = y / me;
          lat = PeMath3.mu_to_phi_wconst(es, mu, rconst);

          if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat), (PeDefs.PE_PI / 2.0)))
            lam = 0.0;
          else
          {
            lam = (x / (PeMath.n(a, es, lat) * Math.Cos(lat)));
          }
        }

        // make sure we didn't go too far wrt +/- 180 degrees
        if (Math.Abs(lam) > PeDefs.PE_PI)
        {
          if (PeMacros.PE_EQ(PeMacros.PE_ABS(lam), PeDefs.PE_PI))
            lam = PeMacros.PE_SGN(PeDefs.PE_PI, lam);
        }

        lon = lam + lon_0;
        lon = PeMath.delta(lon);

        coord[ix, 1] = lat;
        coord[ix, 0] = lon;
        ++icount;
      }
      return icount;
    }


    static internal PeConstants constants(double[] sph, double[] parm)
    {
      PeConstants ce = new PeConstants();
      double a    = sph[0];	  /* Major axis of reference ellipsoid */
      double es   = sph[1];    /* eccentricity squared */
      int isize, dsize;

      if (PeMacros.PE_SPHERE(es))
      {
        // Spherical case doesn't need constants
        dsize = 0;
        ce.ivals = null;
        ce.dvals = null;
      }
      else
      {
        isize = 2;
        dsize = 19;
        ce.ivals = new int[isize];
        ce.dvals = new double[dsize];

        ce.ivals[0] = isize;
        ce.ivals[1] = dsize;

        // Support rectifying latitudes on whole ellipsoid projections
        ce.dvals[0] = PeMath.rect_r(a, es);
        double[] drcon = new double[ce.dvals.Length - 1];
        PeMath3.mu_rectifying_constants(es, drcon, 0);
        Array.Copy(drcon, 0, ce.dvals, 1, drcon.Length);
      }
      return ce;
    }
  }
}
