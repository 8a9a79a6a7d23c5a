/*
 * Converts longitude/latitude in radians to a south-polar stereographic plane and back. sph[1]
 * decides whether the figure is treated as a sphere or an ellipsoid. Both directions read their
 * scale and series terms from dconst, building them with constants when the caller passes none.
 * Both rewrite coord in place (column 0 for longitude or x, column 1 for latitude or y) and return
 * the number of points processed. The ellipsoidal path goes through the conformal latitude, using
 * the coefficient tail that constants writes after the first two dconst slots.
 */
using System; using System.Diagnostics; using System.IO;
namespace ESRI.ArcGIS.PE {
class PePrjStereographicSouthPole
  {
  internal static int forward (double [] sph, double [] parm, int n, double [,] coord, int[] iconst, double[] dconst)
    {
    PeConstants c = null;
    double radius = 0.0;
    double eccentricity = 0.0;
    double lat;
    double lon;
    double central_meridian = 0.0;
    double standard_parallel = 0.0;
    double muf = 0.0; /* meridian unit Factor */
    double e_sqr = 0.0;
    double tmp;
    double x, y, rlat;
    double[] cc = null;

    radius = sph[0];
    eccentricity = sph[1];
    central_meridian = parm[2];
    standard_parallel = parm[3];

    if (null == dconst)
      {
      // Building the constants here lets callers pass a null dconst; if that fails, the call
      // returns 0 and coord is left untouched.
      c = constants(sph, parm);
      if (null == c)
        {
        return 0;
	    }
      dconst = c.getDvals();
      iconst = c.getIvals();
      }
    if (PeMacros.PE_SPHERE(eccentricity))
      {
      muf = dconst[0];
      }
    else
      {
      muf = dconst[0];
      e_sqr = dconst[1];
      // dconst[2..] holds the conformal-latitude coefficients that constants writes; with its
      // 20-slot layout, the copied tail is 18 values long.
      cc = new double[(dconst.Length-2)];
      System.Array.Copy ((System.Array) dconst, (int) (2), (System.Array) cc, (int) (0), (int) (dconst.Length-2));
      }

    int i;
    int count = 0;

    for (i = 0; i < n; i++)
      {
      lat = coord[i,1];
      lon = PeMath.delta(coord[i,0]-central_meridian);
      if (PeMacros.PE_SPHERE(eccentricity))
	{
	// This is the distance from the pole. At lat = -π/2 the tangent argument is 0, so rlat = 0 and
	// the pole maps to the origin; at lat = 0 it is tan(π/4) = 1, giving rlat = muf.
	rlat = muf*Math.Tan((Math.PI/4.0) + lat/2.0);
	x = rlat*Math.Sin(lon);
	// Longitude is measured from the positive y axis, so lon = 0 gives x = 0 and y = rlat; inverse
	// recovers it with Atan2(x, y).
	y = rlat*Math.Cos(lon);
	}
      else
	{
	tmp = PeMath3.phi_to_chi_wconst(eccentricity, lat, cc);
	// The same radius built from the conformal latitude, then divided by dconst[1], the esinp
	// factor from constants; inverse multiplies by it to undo this step.
	rlat = muf*Math.Tan((Math.PI/4.0) + tmp/2.0)/e_sqr;
	x = rlat*Math.Sin(lon);
	y = rlat*Math.Cos(lon);
	}

      coord[i,0] = x;
      coord[i,1] = y;
      count++;
      }

    return (count);
    }

  internal static int inverse (double [] sph, double [] parm, int n, double [,] coord, int[] iconst, double[] dconst)
    {
    PeConstants c = null;
    double radius = 0.0;
    double eccentricity = 0.0;
    double lat;
    double lon;
    double central_meridian = 0.0;
    double standard_parallel = 0.0;
    double muf = 0.0; /* meridian unit factor */
    double e_sqr = 0.0;
    double tmp;
    double x;
    double y;
    double center;
    double scalef;
    double rho;
    double tangent;
    double[] cc = null;

    radius = sph[0];
    eccentricity = sph[1];
    central_meridian = parm[2];
    standard_parallel = parm[3];

    if (null == dconst)
      {
      c = constants(sph, parm);
      if (null == c)
        {
        return 0;
        }
      dconst = c.getDvals();
      iconst = c.getIvals();
      }
    if (PeMacros.PE_SPHERE(eccentricity))
      {
      muf = dconst[0];
      }
    else
      {
      muf = dconst[0];
      e_sqr = dconst[1];
      cc = new double[(dconst.Length-2)];
      System.Array.Copy ((System.Array) dconst, (int) (2), (System.Array) cc, (int) (0), (int) (dconst.Length-2));
      }

    int i;
    int count = 0;
    
    for (i = 0; i < n; i++)
      {
      x = coord[i,0];
      y = coord[i,1];
      rho = PeMath2.zabs(x, y);
      // A zero radius is the projection centre and is returned as the south pole with longitude 0,
      // since Atan2 gives no direction there.
      if (PeMacros.PE_EQ(rho, 0.0))
	{
	lat = -PeDefs.PE_PI2;
	lon = 0.0;
	}
      else if (PeMacros.PE_SPHERE(eccentricity))
	{
	// For a forward-projected point, center = 2·atan(rho/muf) equals π/2 + lat, so
	// -asin(cos(center)) = -asin(-sin(lat)) returns lat.
	center=2.0*Math.Atan(rho/muf);
	scalef = Math.Cos(center);
	lat = -Math.Asin(scalef);
	lon=Math.Atan2(x,y);
	}
      else
	{
        // tangent undoes the forward radius, giving tan(π/4 + chi/2). tmp = π/2 - 2·atan(tangent)
        // is then -chi, and latitude is the negated chi_to_phi result for it.
        tangent = rho/muf*e_sqr;
	tmp = PeDefs.PE_PI2 - 2.0*Math.Atan(tangent);
	lat = -PeMath3.chi_to_phi_wconst(eccentricity, tmp, cc);
	lon= Math.Atan2(x,y);
	}
      
      coord[i,1] = lat;
      // The central meridian is added back and delta normalises the result, mirroring the
      // subtraction in forward.
      coord[i,0] = PeMath.delta(lon+central_meridian);
      count++;
      }
    return(count);
    }

  /* 
     pp_stereographic_constants to compute a set of constants
     for use by the inverse function.
  */
  internal static PeConstants constants(double[] sph, double[] parm)
    {
    PeConstants c = new PeConstants();
    double a = sph[0];
    double e = sph[1];
    double standard_parallel = parm[3];
    double p0s;
    double muf;
    
    int ivalslen = 2;
    // The sphere stores only muf. The ellipsoid stores muf, esinp and 18 conformal coefficients,
    // which forward and inverse find by position.
    int dvalslen = (PeMacros.PE_SPHERE(e))?1:20;
    
    c.ivals = new int[ivalslen];
    c.dvals = new double[dvalslen];
    
    c.ivals[0] = ivalslen;
    c.ivals[1] = dvalslen;
    
    if (PeMacros.PE_SPHERE(e))
      {
      double ssinf;
      // For a standard parallel at the pole (-π/2), p0s = 0, ssinf = 1 and muf = 2a; at the
      // equator, p0s = π/2, ssinf = 0.5 and muf = a.
      p0s = PeMacros.PE_ABS(-PeDefs.PE_PI2 - standard_parallel);
      ssinf = 0.5 * (1.0 + Math.Cos(p0s));
      muf = 2.0*a*ssinf;
      
      c.dvals[0] = muf;
      }
    else
      {
      double e_sqr, esinp, ssinf;
      // e_sqr holds the square root of sph[1] and drives the exponents below, while sph[1] itself
      // appears in the 1 - e·sin² term.
      e_sqr = Math.Sqrt(e);
      esinp = Math.Sqrt(Math.Pow (1.0 + e_sqr, 1.0 + e_sqr) * 
			Math.Pow (1.0 - e_sqr, 1.0 - e_sqr));
      p0s = Math.Sin(standard_parallel);
      ssinf = .5*(1.0 - p0s)* esinp *
	Math.Sqrt(Math.Pow((1.0+e_sqr*p0s)/(1.0-e_sqr*p0s), e_sqr)/(1.0-e*p0s*p0s));
      
      muf = 2.0*a*ssinf;

      c.dvals[0] = muf;
      c.dvals[1] = esinp;
      double[] cc_const = new double[c.dvals.Length-2];
      PeMath3.chi_conformal_constants(e, cc_const, 0);
      System.Array.Copy ((System.Array) cc_const, (int) (0), (System.Array) c.dvals, (int) (2), (int) (cc_const.Length));
      }
    return c;
    }
	
	internal static PeProjListEntry vector = new PeProjListEntry(
	    (int) (PeProjectionDefs.PE_PRJ_STEREOGRAPHIC_SOUTH_POLE) /* pe_id_projection */,
	    "ESRI" /* pe_id_authority */,
	    "10.1.0" /* pe_version */,
	    "Stereographic_South_Pole" /* name */,
	    new PeProjectionFunction (forward),
	    new PeProjectionFunction (inverse),
	    new PePCSConstFunction (constants)
	    );
  }
}
