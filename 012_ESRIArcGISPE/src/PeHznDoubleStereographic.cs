using System;

namespace ESRI.ArcGIS.PE
{
  internal class PeHznDoubleStereographic
  {
    // GCS Horizon function
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
    {
      // The GCS horizon is the plain stereographic one; only the PCS horizon differs for the
      // double stereographic case.
      return PeHznStereographic.horizonGCS(sph, parm);
    }

    // PCS Horizon function
    internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
    {
      PeHorizon[] horizon = null;

      // get parameters
      double radius = sph[0];
      double scale_factor = parm[5];
      double central_meridian = parm[2];
      double false_center_lat = parm[6];

      const double TOL = .25; // centimeters
      const double MINLAT = Math.PI / 180.0; // 1 degree
      const double MAXLAT = Math.PI - MINLAT;

      // Horizon radius grows with the scale factor; for example a scale factor of 1 gives pi -
      // pi/4 = 3pi/4 radians (135 degrees) from the center.
      double sclat_new = Math.PI - (Math.PI / 4.0) * scale_factor;
      // Clamped to at least 1 degree from both the center and its antipode, so the circle never
      // collapses to a point or wraps onto the opposite pole.
      sclat_new = sclat_new > MAXLAT ? MAXLAT : sclat_new;
      sclat_new = sclat_new < MINLAT ? MINLAT : sclat_new;

      // Builds a circle of the clamped angular radius around the center point at central_meridian,
      // false_center_lat; TOL sets the point spacing in centimeters.
      horizon = PeHorizonPCSrtns.circleSetup(radius, 0.0, central_meridian, false_center_lat, sclat_new, TOL);

      int i;
      // Longitudes are normalized before projecting so circle points past the dateline stay in
      // range.
      for (i = 0; i < horizon[0].size; i++)
        horizon[0].coord[i, 0] = PeMath.delta(horizon[0].coord[i, 0]);

      // This check follows the loop, which already reads horizon[0]; the return value of the
      // forward call is not used.
      if (horizon != null)
        i = PePrjDoubleStereographic.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
      return horizon;
    }

    // List Entry

    internal static PeHorzListEntry vector = new PeHorzListEntry(
        43038,
        new PeHorizonFunction(horizonGCS),
        new PeHorizonFunction(horizonPCS),
        null, null,
        new PePCSDefaultsFunction(defaults),
        new PePCSInfoFunction(pcsinfo));

    /// <summary>
    /// Fills only slots 0, 1, 2, 5 and 6 of the caller's array, which must hold at least 7 entries;
    /// the return value is the number of parameters set.
    /// </summary>
    internal static int defaults(PeParameter[] parms)
    {
      parms[0] = PeParmList.getParameter(100001);
      parms[1] = PeParmList.getParameter(100002);
      parms[5] = PeParmList.getParameter(100003);
      parms[2] = PeParmList.getParameter(100010);
      parms[6] = PeParmList.getParameter(100021);
      return 5;
    }

    // Return information about a defined PCS

    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
    {
      // get necessary parameters
      double false_center_lat = parm[6];

      pcsinfo.is_horizon_edge_duplicated = false;
      pcsinfo.is_horizon_convex_hull     = true;

      double angle;
      double scale_factor = parm[5];
      // Same horizon angle as horizonPCS, so the pole report matches the drawn edge.
      angle = Math.PI - (Math.PI / 4.0) * scale_factor;

      // set to PCS_MAX_LAT or PCS_MIN_LAT if they are getting too close
      // to the poles
      const double PCS_MIN_LAT = Math.PI / 180.0;
      // This is pi minus 1 degree written out, the same upper clamp as MAXLAT in horizonPCS.
      const double PCS_MAX_LAT = 3.12413936106985;

      angle = angle > PCS_MAX_LAT ? PCS_MAX_LAT : angle;
      angle = angle < PCS_MIN_LAT ? PCS_MIN_LAT : angle;

      pcsinfo.is_entire_world = false;

		  // Beyond 90 degrees the map covers more than a hemisphere, so the leftover angle past 90
		  // decides whether the far pole is still inside.
		  if (angle > PeDefs.PE_PI2)
		  {
			  // subtract from a full hemisphere
			  angle = angle - (PeDefs.PE_PI2);

        // is the pole on the projection center?
        if (PeMacros.PE_ABS(false_center_lat) < angle)
			  {
				  // both poles in the map
				  pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				  pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			  }

			  // is the angle exactly opposite the north or south pole?
        else if (PeMacros.PE_EQ(PeMacros.PE_ABS(false_center_lat), angle))
			  {
          if (false_center_lat > 0.0)
          {
            pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
            pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
            pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
          }
          else
          {
            pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
            pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
            pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
          }
			  }

			  // the north pole is exactly or mostly opposite the projection center point
			  else if (false_center_lat > 0.0)
			  {
				  pcsinfo.north_pole_location   = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.north_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				  pcsinfo.south_pole_location   = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.south_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.NONE;
			  }

			  // the south pole is exactly or mostly opposite the projection center point
			  else
			  {
				  pcsinfo.north_pole_location   = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.north_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				  pcsinfo.south_pole_location   = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.south_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			  }
		  }
		  else if (PeMacros.PE_EQ(angle, PeDefs.PE_PI2))
		  {
			  // a full hemisphere is being used

        if (PeMacros.PE_ZERO(false_center_lat))
			  {
          pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
          pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				  pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
          pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			  }

        // the north pole is exactly or mostly opposite the projection center point
        else if (false_center_lat > 0.0)
			  {
				  pcsinfo.north_pole_location   = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.north_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				  pcsinfo.south_pole_location   = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.south_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.NONE;
			  }

			  // the south pole is exactly or mostly opposite the projection center point
			  else
			  {
				  pcsinfo.north_pole_location   = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.north_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				  pcsinfo.south_pole_location   = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.south_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			  }
		  }
		  else
		  {
			  // Below a hemisphere the angle becomes the center's pole distance limit; a pole is
			  // inside only if |false_center_lat| exceeds it.
			  angle = PeDefs.PE_PI2 - angle;

        // is the pole on the projection center line?
        if (PeMacros.PE_ABS(false_center_lat) < angle)
			  {
				  // no poles in the map
				  pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				  pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
			  }

			  // is the pole exactly on the projection edge?
        else if (PeMacros.PE_EQ(PeMacros.PE_ABS(false_center_lat), angle))
			  {
          if (false_center_lat > 0.0)
          {
            pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
            pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
            pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
            pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
          }
          else
          {
            pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
            pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
            pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
            pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
          }
			  }

        // the north pole is exactly or mostly opposite the projection center point
        else if (false_center_lat > 0.0)
        {
				  pcsinfo.north_pole_location   = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.north_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				  pcsinfo.south_pole_location   = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.south_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.NONE;
			  }

			  // the south pole is exactly or mostly opposite the projection center point
			  else
			  {
				  pcsinfo.north_pole_location   = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
          pcsinfo.north_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.NONE;
				  pcsinfo.south_pole_location   = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
          pcsinfo.south_pole_geometry   = (int)PePCSInfo.POLE_GEOMETRY.LINE;
			  }
		  }

		  pcsinfo.is_central_meridian_vertical = true;

      // parm[2] is in radians; dividing by the angular unit reports the meridian in the caller's
      // units.
      pcsinfo.central_meridian = parm[2] / ang;

      return 0;
    }

  }
}
