/*
 * Builds the horizon of a stereographic projection as one circle about the north pole. Both
 * horizon routines derive a scale from the latitude in parm[3], with an ellipsoidal variant when
 * sph[1] is not a sphere, and turn it into an angular radius from the pole capped at 179 degrees.
 * That radius either goes to the shared geographic circle builder or is converted to a planar
 * radius, and the circle is then traced directly in projected coordinates.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  /// <summary>
  /// Purpose: Calculate the horizon of the Stereographic projection
  /// </summary>
  internal class PeHznStereographicNorthPole
  {
    /// <summary>
    /// Returns the shared builder's circle about the pole at longitude parm[2], using the angular
    /// radius derived below.
    /// </summary>
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
    {
	    PeHorizon[] phor = null;
      double a, es, parallel;
      double radius, hhlim = 1.5707963267948966, ang_d = 0.017453292519943295, scale, t, sparallel;
    
      a = sph[0];
      es = sph[1];
      parallel = parm[3];
    
      // On a sphere the scale is 0.5*(1 + cos|pi/2 - parm[3]|), so parm[3] = pi/2 gives 1 and 0
      // gives 0.5; otherwise t is the square root of sph[1] and the ellipsoid terms enter through
      // radius.
      if (PeMacros.PE_SPHERE(es))
        scale = 0.5 * (1.0 + Math.Cos(PeMacros.PE_ABS(hhlim - parallel)));
      else
      {
        t = Math.Sqrt(es);
        radius = Math.Sqrt(Math.Pow((1.0 + t), (1.0 + t)) * Math.Pow((1.0 - t), (1.0 - t)));
        sparallel = Math.Sin(parallel);
        scale = 0.5 * (1.0 + sparallel) * radius * Math.Sqrt( Math.Pow( (1.0 - t*sparallel) / (1.0 + t*sparallel), t) / (1.0 - es*sparallel*sparallel));
      }

      // The angular radius from the pole is pi - (pi/4)*scale: 135 degrees for scale 1 and 157.5
      // for scale 0.5. It is capped at pi minus one degree, so the circle stops short of the south
      // pole.
      radius = 3.1415926535897932384626433832795 - 0.7853981633974483 * scale;
      t = 3.1415926535897932384626433832795 - ang_d;
      radius = ((radius > t) ? t : radius);

      phor = PeHorizonGCSrtns.circleSetup(a, es, parm[2], hhlim, radius, .25);
    	return phor;
    }

    /// <summary>
    /// Uses the same angular limit as horizonGCS, turns it into a planar radius and traces the
    /// circle directly in projected coordinates, so no forward call is made.
    /// </summary>
    internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
    {
	    PeHorizon[] phor = null;
      double a, es, lon0, parallel;
      double radius, hhlim = 1.5707963267948966, ang_d = 0.017453292519943295, scale, t, sparallel, es_radius = 0.0;
      double Limit0;
      a = sph[0];
      es = sph[1];
      lon0 = parm[2];
      parallel = parm[3];
      int kind;

      if (PeMacros.PE_SPHERE(es))
        scale = 0.5 * (1.0 + Math.Cos(PeMacros.PE_ABS(hhlim - parallel)));
      else
      {
        t = Math.Sqrt(es);
        es_radius = Math.Sqrt(Math.Pow((1.0 + t), (1.0 + t)) * Math.Pow((1.0 - t), (1.0 - t)));
        sparallel = Math.Sin(parallel);
        scale = 0.5 * (1.0 + sparallel) * es_radius * Math.Sqrt( Math.Pow( (1.0 - t*sparallel) / (1.0 + t*sparallel), t) / (1.0 - es*sparallel*sparallel));
      }
      radius = 3.1415926535897932384626433832795 - 0.7853981633974483 * scale;
      t = 3.1415926535897932384626433832795 - ang_d;
      Limit0 = ((radius > t) ? t : radius);

      // On a sphere the radius is 2*a*scale*tan(Limit0/2); with scale 1 and Limit0 = 135 degrees
      // that is about 4.83a. The ellipsoid form passes the latitude pi/2 - Limit0 through
      // phi_to_chi and divides by es_radius.
      if (PeMacros.PE_SPHERE(es))
        radius = 2.0 * a * scale * Math.Tan(Limit0 / 2.0);
      else {
        t = 1.5707963267948966 - PeMath.phi_to_chi(es, 1.5707963267948966 - Limit0);
        radius = 2.0 * a * scale * Math.Tan(t / 2.0) / es_radius;
      }

      double[,] d1_coord;
      double rx, s;
      int i;
      double siz = 0.25;
      // Steps of 0.25 degrees give 1440 points, plus one more that repeats the first to close the
      // ring.
      int nump = (int)(360.0/siz + 0.5);

      phor = new PeHorizon[1];
      if(phor != null) {
        phor[0] = new PeHorizon();
        phor[0].nump = 1;
	      kind = 1;
        phor[0].kind = kind;
        phor[0].inclusive = 1;
        phor[0].replicate = 0;
        phor[0].size = nump+1;

        phor[0].coord = new double[phor[0].size,2];
        if(phor[0].coord != null) {
          d1_coord = phor[0].coord;
          rx = 0.0;
          s = ang_d * siz;
          // Angles run 0, -0.25, -0.5 degrees and so on, so the circle is traced clockwise from
          // (radius, 0) about the origin (0, 0).
          for(i = 0; i < nump; i++) {
    	    d1_coord[i,0] = radius * Math.Cos(-rx);
            d1_coord[i,1] = radius * Math.Sin(-rx);
            rx = rx + s;
          }
          d1_coord[i,0] = d1_coord[0,0];
          d1_coord[i,1] = d1_coord[0,1];

        } else {
          phor = null;
        }
      }

      return phor;
    }

    internal static int defaults(PeParameter[] parms)
    {
      parms[0] = PeParmList.getParameter(100001);
      parms[1] = PeParmList.getParameter(100002);
      parms[2] = PeParmList.getParameter(100010);
      parms[3] = PeParmList.getParameter(100025);
      return 4;
    }

    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
    {
      pcsinfo.north_pole_location = 2;
      pcsinfo.north_pole_geometry = 1;
      pcsinfo.south_pole_location = 0;
      pcsinfo.south_pole_geometry = 0;
      pcsinfo.is_horizon_convex_hull = true;
      pcsinfo.is_central_meridian_vertical = true;
      // The pole descriptors are fixed; the central meridian is parm[2] divided by ang.
      pcsinfo.central_meridian = parm[2] / ang;
	    return 0;
    } // end pcsinfo

    //
    // Datamembers
    //
    internal static PeHorzListEntry vector = new PeHorzListEntry(43050,
      new PeHorizonFunction(horizonGCS),
      new PeHorizonFunction(horizonPCS),
      null, null,
      new PePCSDefaultsFunction(defaults),
      new PePCSInfoFunction(pcsinfo));
  } // end PeHznStereographicNorthPole
} // end namespace
