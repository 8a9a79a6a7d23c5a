using System;

namespace ESRI.ArcGIS.PE
{

  /// <summary> 
  /// Geometry functions.
  /// </summary>
  public class PeGeometry
  {
    // horizon polygon status (relation of point to horizon)
    public const int PE_POINT_OUTSIDE = 0;
    /// <summary>
    /// Any value other than PE_POINT_OUTSIDE means the point touches or lies in an area. Callers
    /// compare against OUTSIDE only.
    /// </summary>
    public const int PE_POINT_ON_EDGE = 1;
    public const int PE_POINT_ON_EDGE_VERTEX = 3;
    public const int PE_POINT_INSIDE = 4; 

    // want to return clockwise convergence so 'grid' compass would point in that direction also
    public const int PE_CONVERGENCE_TRUE_TO_GRID_NORTH = 1;
    public const int PE_CONVERGENCE_GRID_TO_TRUE_NORTH = (-1);


    /// <summary> 
    /// Determines if a point falls within (inclusive), on the border of, or
    ///outside the specified horizon polygon.  if the horizon polygon
    ///parameter is null, the dynamic projection or geographic horizon polygon
    ///is used, depending on the coord_type parameter.
    /// </summary>
    /// <param name="projcs">: the projected coordinate system to use</param>
    /// <param name="horizon">: the horizon or clip area to use</param>
    /// <param name="coord_type">:
    /// The coord_type should be coded
    /// as follows: <see cref="PeDefs.PE_TRANSFORM_G_TO_P"/> or
    /// <see cref="PeDefs.PE_TRANSFORM_P_TO_G"/> by way of <see cref="PeCoordinateType"/>. 
    /// If the
    /// coordinates being passed in are degrees, or more properly, the angular units
    /// of the coordinate system, then one would pass in a
    /// coord_type of <see cref="PeDefs.PE_TRANSFORM_G_TO_P"/>. If
    /// the two number being passed in are meter along east and
    /// north, then the coord_type would be <see cref="PeDefs.PE_TRANSFORM_P_TO_G"/>.       
    /// </param>
    /// <param name="lam_or_x">:Longitude (chosen by type from the range -180.0 to +180.0) or X value</param>
    /// <param name="phi_or_y">:Latitude (in chosen units on the range -90.0 to +90.0) or Y value</param>
    /// <returns>A status value indicating if a point falls within (inclusive), on the border of, or
    ///outside the specified horizon polygon, or -1 if there is no horizon or the coordinate type is invalid.</returns>
    public static int point_to_horizon_relation(PeProjcs projcs, 
      PeHorizon[] horizon, 
      int coord_type, 
      double lam_or_x, 
      double phi_or_y)
    {
      double x1, y1, x2, y2;    // envelope coordinates
      double tx;                // x coord converted to generated geographic

      // possible dynamic horizon
      bool free_horizon = false;

      // pcs and gcs factor
      double factor = 1.0;

      // values to get centroid of non-inclusive regions
      double[] yshift = new double[3];

      int idx=0;            // index of current regin

      // basics
      if (coord_type == PeDefs.PE_TRANSFORM_G_TO_P)
      {
        // factor converts the coordinate system's angular unit to radians. For degrees it is about
        // 0.0174533.
        factor = projcs.getGeogcs().getUnit().getUnitFactor();
    
        // wrap to generated GCS for WORLD_{AZIMUTHAL,PLANAR} jobs
        lam_or_x = PeMath.delta(lam_or_x * factor) / factor;

        // possible dynamic horizon
        if (horizon == null)
        {
          // A generated horizon serves this call only and is dropped at the end.
          horizon = projcs.horizonGcsGenerate();
          if (horizon == null)
            return (-1);    // no horizon
      
          free_horizon = true;
        }
      }
      else if (coord_type == PeDefs.PE_TRANSFORM_P_TO_G)
      {
        // possible dynamic horizon
        if (horizon == null)
        {
          horizon = projcs.horizonPcsGenerate();
          if (horizon == null)
            return (-1);        // no horizon
      
          free_horizon = true;
        }
      }
      else
        return (-1);    // invalid coordinate type

      // for efficiency, count borders as outside and if no real polys then return
      // point outside (there is usally only one horizon, but just in case...)
      int rstat = PE_POINT_OUTSIDE;

      // check point regions
      if (horizon != null)
      {
        // look for a containing area
        bool found4 = false;   // true if we found an area
        bool found = false;    // true after we find containing area 
        // The region count is read from horizon[0].nump, so the array must hold at least that many
        // entries.
        for (idx = 0; idx < horizon[0].nump; idx++)
        {
          if ((horizon[idx].kind == PeDefs.PE_HORIZON_RECT) ||
          (horizon[idx].kind == PeDefs.PE_HORIZON_POLY))
          {
            // Once any inclusive region has been seen, misses in later non-inclusive regions no
            // longer mark the point as inside.
            if (horizon[idx].inclusive != 0)
              found4 = true;

            // look at replication areas
            int nrep = 0;       // number of replicated areas
            // Shifts are one full turn in the coordinate system's angular unit. With degrees, 2π /
            // 0.0174533 is 360, so replicate 2 tests x − 360, 1 tests x + 360, and 3 tests both.
            // Other values and projected input test only the unshifted region.
            yshift[0] = 0.0;    // this one is not shifted              
            yshift[1] = 0.0;
            yshift[2] = 0.0;
            if (coord_type == PeDefs.PE_TRANSFORM_G_TO_P)
            {
              switch (horizon[idx].replicate)
              {
                case 2:  // east replica
                  nrep = 1;
                  yshift[1] = ((-2.0 * PeDefs.PE_PI) / factor);
                  break;

                case 1:  // west replica
                  nrep = 1;
                  yshift[1] = ((2.0 * PeDefs.PE_PI) / factor);
                  break;

                case 3:  // both east and west replicas
                  nrep = 2;
                  yshift[1] = ((-2.0 * PeDefs.PE_PI) / factor);
                  yshift[2] = ((2.0 * PeDefs.PE_PI) / factor);
                  break;
              }
            }

            // rectangular polygons
            if (horizon[idx].kind == PeDefs.PE_HORIZON_RECT)
            {
              // Edge tests come before the inclusive test, so a point on the border of a
              // non-inclusive rectangle still reports an edge. A miss in a non-inclusive
              // rectangle, with no inclusive region seen so far, reports INSIDE.
              for (int i = 0; i <= nrep; i++)
              {
                // get the rectagle limits
                x1 = horizon[idx].coord[0, 0] + yshift[i];
                y1 = horizon[idx].coord[0, 1];
                x2 = horizon[idx].coord[1, 0] + yshift[i];
                y2 = horizon[idx].coord[1, 1];

                // handle one area
                if ((x1 <= lam_or_x) && (x2 >= lam_or_x) &&
                    (y1 <= phi_or_y) && (y2 >= phi_or_y))
                {
                  // on border
                  if ((lam_or_x == x1) || (lam_or_x == x2) ||
                      (phi_or_y == y1) || (phi_or_y == y2))
                  {
                    if (((lam_or_x == x1) || (lam_or_x == x2)) &&
                        ((phi_or_y == y1) || (phi_or_y == y2)))
                      rstat = PE_POINT_ON_EDGE_VERTEX;
                    else
                      rstat = PE_POINT_ON_EDGE;
                  }
                  else if (horizon[idx].inclusive != 0)
                    rstat = PE_POINT_INSIDE;
                  else
                    rstat = PE_POINT_OUTSIDE;

                  // Stops at the first replica that contains or touches the point.
                  found = true;
                  break;
                }

                // record if non-inclusive horizon region
                if ((horizon[idx].inclusive == 0) && (found4 == false))
                  rstat = PE_POINT_INSIDE;

              }  /* stop looking at replicates */
            }
            else if (horizon[idx].kind == PeDefs.PE_HORIZON_POLY)
            {
              // polygon regions

              // look at all replicas until we count a hit
              for (int i = 0; i <= nrep; i++)
              {
                // scroll the polygon within the rectangle
                tx = (lam_or_x - yshift[i]);

                // handle one area
                rstat = point_to_poly_relation(tx, phi_or_y, horizon[idx].coord,
                          horizon[idx].size);

                // if hit
                if (rstat != PE_POINT_OUTSIDE)
                {
                  // convert possible inside's to non-inclusive
                  if ((rstat == PE_POINT_INSIDE) && (horizon[idx].inclusive == 0))
                    rstat = PE_POINT_OUTSIDE;
                  else if ((rstat == PE_POINT_INSIDE) && (horizon[idx].inclusive != 0))
                    rstat = PE_POINT_INSIDE;

                  // An INSIDE hit in a non-inclusive polygon becomes OUTSIDE. Edge and vertex
                  // results are kept as they are.
                  found = true;
                  break;
                }
                else
                {
                  // record falling in a non-inclusive horizon area
                  if ((horizon[idx].inclusive == 0) && (found4 == false))
                    rstat = PE_POINT_INSIDE;
                }

              } /* stop looking at replicates */
            }

            // The first region that contains or touches the point decides the result, so region
            // order matters.
            if (found)
              break;
          }

        } /* stop looking for a containing or on area */

        // free up any resources used
        if (free_horizon)
          horizon = null;
      }

     return rstat;
    }

    /// <summary> 
    /// Calculates convergence angle.
    /// </summary>
    /// <param name="projcs">:the projected coordinate system to use</param>
    /// <param name="coord_type">:The coord_type should be coded
    /// as follows: <see cref="PeDefs.PE_TRANSFORM_G_TO_P"/> or
    /// <see cref="PeDefs.PE_TRANSFORM_P_TO_G"/> by way of 
    /// <see cref="PeCoordinateType"/>. 
    /// If the
    /// coordinates being passed in are degrees, or more properly, the angular
    /// units of the coordinate system, then one would pass in a
    /// coord_type of <see cref="PeDefs.PE_TRANSFORM_G_TO_P"/>.  
    /// If the two number being passed in are
    /// meter along east and north, then the coord_type would be
    /// <see cref="PeDefs.PE_TRANSFORM_P_TO_G"/>.    
    /// </param>
    /// <param name="lam_or_x">:Longitude (chosen by type from the range -180.0 to +180.0) or X value</param>
    /// <param name="phi_or_y">:Latitude (in chosen units on the range -90.0 to +90.0) or Y value</param>
    /// <param name="convergence_direction">:Specify whether you want a clockwise convergence 
    /// (grid angle to true angle), which you determine by setting a positive value for this parameter. 
    /// OR a counterclockwise 
    /// convergence (true angle to grid angle), which you determine by setting a negative value.
    /// </param>
    /// <param name="do_inclusion_check">:determines whether or not you want to do an inclusion check. 
    /// If you set this 
    /// to true, it specifies that you want the function to examine these coordinates to determine 
    /// whether they fall in the "real" area of the projection. Since the vast majority of coordinates one 
    /// processes with the API are real-world x-y or lat-long values that fall in the proper range when expressed in the 
    /// current system, this parameter should usually be set to false. This saves execution time. 
    /// </param>
    /// <param name="horizon">
    /// Horizon specification is used for inclusion check only. It allows the caller to 
    /// supply a known valid projected or geographic horizon. It can be an array of <see cref="PeHorizon"/>.  If horizon 
    /// is null when the inclusion check is done then the horizon of the projected coordinate system is generated.
    /// </param>
    /// <returns>
    /// If the function succeeds, the return value is a convergence angle in radians, positive clockwise. 
    /// If the function fails, NaN. Use <see cref="Double.IsNaN"/> to check for undefined values.
    /// </returns>
    public static double convergence_angle(PeProjcs projcs, 
                int coord_type, 
                double lam_or_x, 
                double phi_or_y, 
                int convergence_direction, 
                bool do_inclusion_check, 
                PeHorizon[] horizon)
    {
      // The step is π/2 × 10⁻⁷ radians of rectifying latitude. On a 6371 km sphere that is about 1
      // m along the meridian.
      const double incremental = 0.00000015707963267948966;

      PeGeogcs geogcs;          // GCS_NAD27, GCS_WGS_72, etc
      PeSpheroid spheroid;      // Clarke_1866, WGS_72, etc
      PePCSInfo pcsInfo;        // pole information of the projection
      double flattening;        // how 'squashed' the sphere is
      double eccSquared;        // eccentricity squared
      double unitFactor;        // unit conversion factor

      // temps
      double[,] P = new double[2, 2];
      double lam, phi;              // input in geographic coordinates
      double tphi = 0.0;            // latitude of the test point
      double ux = 0.0;
      double uy = 0.0;              // input in projected coordinates
      double vx, vy;                // test point in projected coordinates
      double mv;                    // rectifying latitude
      double theta;                 // convergence
      double u = 0.0;               // return status
      bool done = false;            // result already known at the pole

      // check for point in horizon
      if (do_inclusion_check)
      {
        // Only a clear OUTSIDE rejects the point. Edge and vertex results go on to the
        // calculation.
        int horiz_status = point_to_horizon_relation(projcs,
                horizon, coord_type, lam_or_x, phi_or_y);
        if (horiz_status == PeGeometry.PE_POINT_OUTSIDE)
        {
          u = Double.NaN;
          return u;
        }
      }

      geogcs = projcs.getGeogcs();

      spheroid = geogcs.getDatum().getSpheroid();
      flattening = spheroid.getFlattening();
      // e² = f(2 − f). For f = 1/298.257 this gives about 0.00669.
      eccSquared = (flattening * (2.0 - flattening));
      unitFactor = geogcs.getUnit().getUnitFactor(); // i.e. radians

      // small step in radians of rectifying latitude
      double dv = incremental;

      // get the input point in geographic coordinates
      if (coord_type == PeDefs.PE_TRANSFORM_G_TO_P)
      {
        lam = lam_or_x;
        phi = phi_or_y;
      }
      else if (coord_type == PeDefs.PE_TRANSFORM_P_TO_G)
      {
        ux = lam_or_x;
        uy = phi_or_y;
        P[0, 0] = ux;
        P[0, 1] = uy;

        // Converts in place, so P[0] now holds longitude and latitude in the geographic system's
        // angular unit.
        PeCSTransformations.projToGeog(projcs, 1, P);

        lam = P[0, 0];
        phi = P[0, 1];
      }
      else    // invalid type
        return Double.NaN;

      // calculate a test latitude that is a little further north than the
      // original test point
      const double EpsLatitude = 1.5707963267948966;

      // The point counts as polar when |phi| in radians equals π/2 within PE_EQ's tolerance.
      bool isNearPole = PeMacros.PE_EQ(PeMacros.PE_ABS(phi) * unitFactor, 
        EpsLatitude);
      if (!isNearPole)
      {
        // The step is taken in rectifying latitude, which is proportional to meridian arc length,
        // so the test point lies a fixed distance north, not a fixed angle.
        mv = PeMath.phi_to_mu(eccSquared, phi * unitFactor) + dv;
        tphi = PeMath.mu_to_phi(eccSquared, mv) / unitFactor;
      }
      else
      {
        // the point is at a pole, the behavior depends on how the
        // projection shows the pole

        pcsInfo = PePCSInfo.generate(projcs, 0);
        // Without pole information the polar cases cannot be decided, so the result is NaN.
        if (pcsInfo == null)	
        {
          u = Double.NaN;
          return u;
        }

        if (phi > 0.0)
        {
          // A pole drawn as a single interior point returns 0 for every longitude.
          if ((pcsInfo.north_pole_location == (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS &&
              pcsInfo.north_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.POINT))
          {
            // the entire pole is a single point, convergence is complete over all
            // longitudes!
            u = 0.0;
            done = true;
          }
          else if (pcsInfo.north_pole_location == (int)PePCSInfo.POLE_LOCATION.EDGE_PCS)
          {
            if (pcsInfo.north_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.POINT)
            {
              // measure along the central meridian
              lam = pcsInfo.central_meridian;
              // There is no point north of the pole, so the roles swap. The pole becomes the
              // northern test point and the input latitude moves one step south of it, keeping the
              // baseline south to north.
              tphi = phi;
              mv = 1.5707963267948966 - dv;
              phi = PeMath.mu_to_phi(eccSquared, mv) / unitFactor;
            }
            else
            if ((pcsInfo.north_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.LINE) ||
                (pcsInfo.north_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.LINE))
            {
              // use the given longitude with a point just below the pole
              tphi = phi;
              mv = 1.5707963267948966 - dv;
              phi = PeMath.mu_to_phi(eccSquared, mv) / unitFactor;
            }
          }
          else if (pcsInfo.north_pole_location == (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS)	
          {
            // our hemisphere is located entirely outside of its projection!
            u = Double.NaN;
            done = true;
          }
        }
        else if ((pcsInfo.south_pole_location == (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS) &&
                 (pcsInfo.south_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.POINT))
        {
          // the entire pole is a single point, convergence is complete over all
          // longitudes!
          u = 0.0;
          done = true;
        }
        else if (pcsInfo.south_pole_location == (int)PePCSInfo.POLE_LOCATION.EDGE_PCS)
        {
          if (pcsInfo.south_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.POINT)
          {
            // measure along the central meridian
            lam = pcsInfo.central_meridian;
            // Near the south pole the test point is one step north of the pole, and the input
            // point is left unchanged.
            mv = -PeDefs.PE_PI2 + dv;
            tphi = PeMath.mu_to_phi(eccSquared, mv) / unitFactor;
          }
          else
          if ((pcsInfo.south_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.LINE) ||
              (pcsInfo.south_pole_geometry == (int)PePCSInfo.POLE_GEOMETRY.LINE))
          {
            mv = -PeDefs.PE_PI2 + dv;
            tphi = PeMath.mu_to_phi(eccSquared, mv) / unitFactor;
          }
        }
        else if (pcsInfo.south_pole_location == (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS)
        {
          // our hemisphere is located entirely outside of its projection!
          u = Double.NaN;
          done = true;
        }

        pcsInfo = null; // goodbye
        // u is either 0 or NaN here, as set by the polar cases above.
        if (done)
          return u;
      }

      // project the input point and the test point
      if (coord_type == PeDefs.PE_TRANSFORM_G_TO_P || (isNearPole && phi > 0.0))
      {
        // Geographic input needs both points projected, and so does a north pole input whose
        // latitude moved south above. For other projected input, ux and uy already hold the
        // input, so only the test point is projected below.
        P[0, 0] = lam;
        P[0, 1] = phi;
        P[1, 0] = lam;
        P[1, 1] = tphi;

        PeCSTransformations.geogToProj(projcs, 2, P);

        ux = P[0, 0];
        uy = P[0, 1];
        vx = P[1, 0];
        vy = P[1, 1];
      }
      else
      {
        P[0, 0] = lam;
        P[0, 1] = tphi;

        PeCSTransformations.geogToProj(projcs, 1, P);

        vx = P[0, 0];
        vy = P[0, 1];
      }

      // Atan2(dx, dy) measures the bearing of the northward step from the grid y axis, positive
      // toward +x. Example: dx = dy = 1 gives π/4.
      theta = System.Math.Atan2(vx - ux, vy - uy);

      // streamline the code by replacing cw/ccw parameter with +/- radian angle
      convergence_direction = (int) PeMacros.PE_SGN(1.0, convergence_direction);   // normalize

      // add the clockwise thing 
      int lclockwise = +1;        // as an int (absolute) not direction

      // handle a radian angle for the caller
      u = theta * (-lclockwise * convergence_direction);

      return u;
    }

    // robust method for telling where a point is relative to a polygon
    // PE_POINT_OUTSIDE, PE_POINT_ON_EDGE, PE_POINT_ON_EDGE_VERTEX, PE_POINT_INSIDE
    private static int point_to_poly_relation(double x, double y, double[,] coord, int n)
    {
      double xsect;         // line intercept position
      int w1, w2 = 0;       // wind values for areas left and right of edge
      int inside, outside;  // side counts
      int i, j;             // polygon segment indices

      inside = outside = 0;
      for (i = 0; i < n; i++)
      {
        double    dx, dy;               // current polygon vertex relative position
        double    sx, sy;               // previous polygon vertex relative position
        bool start, end;        // start and end of the current segment

        // x,y relative to current point x[i], y[i]
        dx = (coord[i, 0] - x);
        dy = (coord[i, 1] - y);

        // check for 'vertex on boarder' border cases
        if ((dx == 0.0) && (dy == 0.0))
          return PE_POINT_ON_EDGE_VERTEX;           // point is on boarder

        // previous polygon vertex relative position x[i-1], y[i-1]
        j = (i + n - 1) % n;
        sx = (coord[j, 0] - x);
        sy = (coord[j, 1] - y);

        // see if test ray passes thru this segment
        start = (dy > 0.0) != (sy > 0.0);
        end = (dy < 0.0) != (sy < 0.0);
        if (start || end)
        {
          // see if on left or right of this segment
          xsect = (dx * sy - sx * dy) / (sy - dy);     // calculate x intercept
          // inside counts crossings of the rightward ray using the above rule. outside counts
          // crossings of the leftward ray using the below rule.
          w1 = ((start) && (xsect > 0.0)) ? 1 : 0;
          w2 = ((end) && (xsect < 0.0)) ? 1 : 0;

          inside += w1;
          outside += w2;
        }
      }

      // Both parities agree for points clearly inside or outside and differ only on an edge. For
      // the square (0,0)-(2,2), the point (1,1) gives 1 and 1, so INSIDE. The point (2,1) gives 0
      // and 1, so ON_EDGE.
      if ((inside % 2) != (outside % 2))
        return PE_POINT_ON_EDGE;
      else
        return (((inside % 2) == 1) ? PE_POINT_INSIDE : PE_POINT_OUTSIDE);
    }
  }
}
