/*
 * Builds the horizon of a two-point equidistant projection as a thin strip on a sphere of radius
 * sph[0]. It finds points p1 and p2 that lie pi minus half the control-point distance from the
 * midpoint, then wraps a ring offset 100 units to each side of the arc joining them, with rounded
 * ends. horizonGCS picks one of three constructions: p1 or p2 on a pole, p1 and p2 on opposite
 * meridians, or neither. It assembles the ring in fixed work buffers and then copies it out.
 * horizonPCS reverses that ring, drops repeated pole points and projects it with the forward
 * routine.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  /// <summary>
  /// Purpose: Calculate the horizon of the PeTwoPointEquidistant projection
  /// </summary>
  internal class PeHznTwoPointEquidistant
  {
	  // ******* External datamembers ********
	  internal static PeHorzListEntry vector = new PeHorzListEntry(43031,
		  new PeHorizonFunction(horizonGCS),
		  new PeHorizonFunction(horizonPCS), // horizon of projection
		  null,
		  null,
		  new PePCSDefaultsFunction(defaults),
		  new PePCSInfoFunction(pcsinfo));

	  /// <summary>
	  /// Returns one ring marked inclusive 0, or null when the control points are antipodal.
	  /// Coincident control points yield a circle about them instead.
	  /// </summary>
	  internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
    {
      PeHorizon[] phor = null;
      double lon_1, lon_2, lat_1, lat_2, a, d, az_back, w, r, t, dt, rz, siz, ang_d = 0.017453292519943295, hhlim, bblim, th, th2;
      PeDouble d1 = new PeDouble(), d2 = new PeDouble(), d3 = new PeDouble();
      // Every ring is assembled in these 7500-row buffers, and only the used rows are copied into
      // the result.
      double[,] coord1 = new double[7500,2], coord2 = new double[7500,2], coord3 = null;
      double l, l1, lt, Limit0, Limit1;
      PeDouble l_o = new PeDouble(), phi_o = new PeDouble(), az = new PeDouble();
      PeDouble phi_p1 = new PeDouble(), phi_p2 = new PeDouble(), l_p1 = new PeDouble(), l_p2 = new PeDouble(), sd = new PeDouble();
      PeDouble az_ref1 = new PeDouble(), az_ref2 = new PeDouble();
      int i, j, k, m, n_points, kind = 0, inclusive = 0, replicate, nump;
      bool c1_flag, c2_flag;

      a = sph[0];

      // Distance and azimuth between the two control points.
      PeLineType.geodesic_distance(a, 0.0, parm[8], parm[3], parm[9], parm[4], d1, az_ref1, null);
      // d is the control-point separation as an angle in radians, because the geodesic call
      // returns a length on a sphere of radius a.
      d = d1.val / a;
      // Antipodal control points have no unique midpoint, so no horizon is built.
      if(PeMacros.PE_EQ(d, Math.PI)){
        return null;
      }      
      // Halving the distance lets the next call step from the first control point along az_ref1 to
      // the midpoint (l_o, phi_o).
      d1.val = d1.val / 2;

      // Midpoint between the two control points.
      PeLineType.geodesic_coordinate(a, 0.0, parm[8], parm[3], d1.val, az_ref1.val, l_o, phi_o);

      // For coincident points the horizon is a circle about them with angular radius
      // 3.141592453589793, just under pi, at a 0.25 step.
      if(PeMacros.PE_ZERO(d)) {
        r = 3.141592453589793;
        return PeHorizonGCSrtns.circleSetup(a, 0.0, l_o.val, phi_o.val, r, .25);
      }

      // Antipode of the midpoint and the azimuths along the line through the control points.
      lon_1 = PeMath.delta(l_o.val + Math.PI);
      // (lon_1, lat_1) is the antipode of the midpoint. az_back reverses az_ref2, the azimuth from
      // the midpoint toward the second control point, by adding or subtracting pi.
      lat_1 = -phi_o.val;
      PeLineType.geodesic_distance(a, 0.0, l_o.val, phi_o.val, parm[9], parm[4], null, az_ref2, null);
      az_back = az_ref2.val - PeMacros.PE_SGN(Math.PI, az_ref2.val);

      // Points on that line, in both directions from the midpoint.
      lon_2 = Math.PI - d / 2.0;
      // Stepping pi - d/2 from the midpoint in each direction reaches the antipodes of the control
      // points: p2 ends up d/2 + (pi - d/2) = pi from the first control point, and p1 likewise
      // lies pi from the second. For example, d = 60 degrees gives a 150-degree step, so p2 lies
      // 120 degrees beyond the second control point. The short arc p1–p2 has length d and passes
      // through (lon_1, lat_1).
      d1.val = lon_2 * a;
      PeLineType.geodesic_coordinate(a, 0.0, l_o.val, phi_o.val, d1.val, az_ref2.val, l_p2, phi_p2);
      PeLineType.geodesic_coordinate(a, 0.0, l_o.val, phi_o.val, d1.val, az_back, l_p1, phi_p1);
      PeLineType.geodesic_distance(a, 0.0, lon_1, lat_1, l_p2.val, phi_p2.val, null, d3, null);
      lat_2 = d3.val - PeMacros.PE_SGN(Math.PI, d3.val);

      // siz is the offset of the strip from the arc, in the same length unit as a.
      siz = 100.0;

      c1_flag = false;
      c2_flag = false;
      // c1_flag means p1 or p2 lies on a pole; c2_flag means their longitudes differ by pi, so
      // both lie on one meridian great circle.
      if (PeMacros.PE_EQ(Math.Abs(phi_p2.val), PeDefs.PE_PI2) || PeMacros.PE_EQ(Math.Abs(phi_p1.val), PeDefs.PE_PI2))
        c1_flag = true;
      if (PeMacros.PE_EQ(Math.Abs(PeMath.delta(l_p1.val - l_p2.val)), Math.PI))
        c2_flag = true;

      // In the pole case the arc follows the meridian of the non-polar point. The strip is built
      // on meridian 0, from latitude th to the pole latitude l, and shifted by w at the end.
      if(c1_flag) { // one of the points lies on a pole.
        kind = 1;
        inclusive = 0;
        if (Math.Abs(phi_p1.val) > Math.Abs(phi_p2.val)) {
          l = phi_p1.val;
          th = phi_p2.val;
          w = l_p2.val;
        }
        else {
          l = phi_p2.val;
          th = phi_p1.val;
          w = l_p1.val;
        }
        // replicate is 3 when |w| is below pi; otherwise it is 2 for positive w and 1 for negative
        // w.
        if (Math.Abs(w) < Math.PI) {
          replicate = 3;
        }
        else
          replicate = (w > 0.0 ? 2 : 1);

        // rz is +1 for a pole at positive latitude and -1 otherwise; t = rz*pi/2 is the azimuth
        // used for every offset along the meridian.
        rz = (PeMacros.PE_SGN(1,l) > 0 ? 1.0 : -1.0);
        t = rz * PeDefs.PE_PI2;

        nump = 720;
        // Puts 720 latitudes along meridian 0 into coord1. The ring then starts with two points
        // spanning the whole pole edge, at longitudes -rz*pi and rz*pi.
        PeLineType.geodesic_densify_segment(a, 0.0, 0.0, th, 0.0, l, coord1, 0.0, nump);
        k = 0;
        coord2[k,0] = rz * -Math.PI;
        coord2[k,1] = rz * PeDefs.PE_PI2;
        k++;
        coord2[k,0] = rz * Math.PI;
        coord2[k,1] = rz * PeDefs.PE_PI2;
        k++;
        r = coord1[(nump-1),1];
        PeLineType.geodesic_coordinate(a, 0.0, 0.0, r, siz, t, d2, d3);
        coord2[k,0] = rz * Math.PI;
        coord2[k,1] = d3.val;
        k++;
        coord2[k,0] = d2.val;
        coord2[k,1] = d3.val;
        k++;
        r = coord1[(nump-2),1];
        // The last densified step next to the pole is split into ten, adding nine extra offsets so
        // the strip follows the meridian closely there.
        dt = (rz * PeDefs.PE_PI2 - r)/(double)10.0;
        r = rz * PeDefs.PE_PI2;
        for(i = 1; i < 10; i++) {
          r = r - dt;
          PeLineType.geodesic_coordinate(a, 0.0, 0.0, r, siz, t, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }
        // Walks back down the meridian, offsetting each densified latitude by siz.
        for(i = nump-2; i >= 0;i--) {
          r = coord1[i,1];
          PeLineType.geodesic_coordinate(a, 0.0, 0.0, r, siz, t, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }

        // Nine more offsets about th, with the azimuth turning in 10-degree steps from t, round
        // off the far end of the strip.
        dt = 10.0 * ang_d;
        az.val = t;
        for(i = 1; i < 10; i++) {
          az.val = az.val + dt;
          PeLineType.geodesic_coordinate(a, 0.0, 0.0, th, siz, az.val, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }
        // The other side is a mirror image: points from k-2 back to index 2 are copied with
        // negated longitude, and the first point then closes the ring.
        j = k-2;
        for(i = j; i > 1;i--) {
          coord2[k,0] = -coord2[i,0];
          coord2[k,1] = coord2[i,1];
          k++;
        }
        coord2[k,0] = coord2[0,0];
        coord2[k,1] = coord2[0,1];
        k++;
        nump = k;
	      // Everything was built on meridian 0, so adding w moves the strip onto the meridian of
	      // the non-polar point.
	      for(i = 0; i < nump; i++)
		      coord2[i,0] += w;
      }
      else if(c2_flag) { // the points lie on opposite meridians.
        kind = 1;
        inclusive = 0;

        // In the opposite-meridian case, w and th come from the point with the smaller absolute
        // longitude and th2 from the other; replicate is chosen from w as in the pole case.
        if (Math.Abs(l_p1.val) <= Math.Abs(l_p2.val)) {
          w = l_p1.val;
          th = phi_p1.val;
          th2 = phi_p2.val;
        }
        else {
          w = l_p2.val;
          th = phi_p2.val;
          th2 = phi_p1.val;
        }
        if (Math.Abs(w) < Math.PI) {
          replicate = 3;
        }
        else
          replicate = (w > 0.0 ? 2 : 1);

        // rz follows the sign of lat_1, the latitude of the antipode of the midpoint, and picks
        // the pole the ring runs through. l1 = rz*pi/2 is that pole's latitude, and t = -rz*pi/2
        // is the offset azimuth.
        rz = (PeMacros.PE_SGN(1,lat_1) > 0 ? 1.0 : -1.0);
        t = rz * -PeDefs.PE_PI2;
        l1 = rz * PeDefs.PE_PI2;

        // starting line
        az.val = t + rz * t;
        // Starting cap: nine offsets about th, with the azimuth turning in 10-degree steps from t
        // + rz*t.
        dt = 10.0 * ang_d;
        k = 0;
        for(i = 0; i < 9; i++) {
          PeLineType.geodesic_coordinate(a, 0.0, 0.0, th, siz, az.val, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
          az.val = az.val + dt;
        }

        // along the first meridian
        nump = 720;
        // Offsets run along meridian 0 from th up to the pole latitude, with the final step split
        // into ten. They end with a point at the pole latitude's offset, pinned to longitude
        // -rz*pi/2.
        PeLineType.geodesic_densify_segment(a, 0.0, 0.0, th, 0.0, l1, coord1, 0.0, nump);
        j = nump-2;
        for(i = 0; i <= j; i++) {
          r =  coord1[i,1];
          PeLineType.geodesic_coordinate(a, 0.0, 0.0, r, siz, t, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }
        r = coord1[j,1];
        dt = (l1 - r)/10.0;
        for(i =1; i < 10; i++) {
          r = r + dt;
          PeLineType.geodesic_coordinate(a, 0.0, 0.0, r, siz, t, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }
        PeLineType.geodesic_coordinate(a, 0.0, 0.0, l1, siz, t, null, d3);
        coord2[k,0] = rz * -PeDefs.PE_PI2;
        coord2[k,1] = d3.val;
        k++;

        // along the opposite meridian
        PeLineType.geodesic_densify_segment(a, 0.0, 0.0, l1, Math.PI, th2, coord1, 0.0, nump);
        // The second leg runs on longitude pi from the pole down to th2, offset with azimuth -t;
        // its first step next to the pole is again split into ten.
        r = coord1[1,1];
        dt = (l1 - r)/10.0;
        r = l1;
        for(i = 1; i < 10; i++) {
          r = r - dt;
          PeLineType.geodesic_coordinate(a, 0.0, Math.PI, r, siz, -t, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }
        j = nump-2;
        for(i = 1; i < j; i++) {
          r = coord1[i,1];
          PeLineType.geodesic_coordinate(a, 0.0, Math.PI, r, siz, -t, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
        }
        // Ten cap points about th2 turn the azimuth from -t in 10-degree steps, and the last
        // point's longitude is then forced to -rz*pi.
        az.val = -t;
        dt = 10.0 * ang_d;
        for(i = 0; i <= 9; i++) {
          PeLineType.geodesic_coordinate(a, 0.0, Math.PI, th2, siz, az.val, d2, d3);
          coord2[k,0] = d2.val;
          coord2[k,1] = d3.val;
          k++;
          az.val = az.val + dt;
        }

        coord2[k-1,0] = rz * -Math.PI;

        // The half built so far is reversed with negated longitudes into coord1, behind two
        // pole-edge points at -rz*pi and rz*pi. It is copied back and mirrored once more, so the
        // ring covers both sides of the arc before closing.
        j = k;
        k = 0;
        coord1[k,0] = rz * -Math.PI;
        coord1[k,1] = l1;
        k++;
        coord1[k,0] = rz * Math.PI;
        coord1[k,1] = l1;
        k++;
        for(i = j-1; i >= 0; i--) {
          coord1[k,0] = -coord2[i,0];
          coord1[k,1] = coord2[i,1];
          k++;
        }
        j = k;
        k = 0;
        for(i = 0; i < j; i++) {
          coord2[k,0] = coord1[i,0];
          coord2[k,1] = coord1[i,1];
          k++;
        }
        for(i = j-2; i > 1; i--) {
          coord2[k,0] = -coord1[i,0];
          coord2[k,1] = coord1[i,1];
          k++;
        }
        coord2[k,0] = coord2[0,0];
        coord2[k,1] = coord2[0,1];
        k++;
        nump = k;
	      // The strip was built about longitudes 0 and pi; adding w moves it onto the meridians of
	      // p1 and p2.
	      for(i = 0; i < nump; i++)
		      coord2[i,0] += w;

      }
      else {                                // general case.
        // In the general case all longitudes are taken relative to w = lon_1, so the arc, which
        // passes through (lon_1, lat_1), is centred on meridian 0. hhlim and bblim are the
        // relative longitudes of p1 and p2.
        kind = 1;
        inclusive = 0;

        nump = 720;

        // densify between the two points, relative to the antipode of the midpoint.
        w = lon_1;
        hhlim = PeMath.delta(l_p1.val - w);
        bblim = PeMath.delta(l_p2.val - w);

        // Puts 720 points along the arc from p1 to p2 into coord1.
        PeLineType.geodesic_densify_segment(a, 0.0, hhlim, phi_p1.val, bblim, phi_p2.val, coord1, 0.0, nump);
        j = nump - 1;

        PeLineType.geodesic_distance(a, 0.0, l_p1.val, phi_p1.val, l_p2.val, phi_p2.val, sd, null, null);
        sd.val = sd.val/a;

        // densify further the segments with larger latitude.
        Limit0 = 85.0*ang_d;
        // Segments above latitude Limit0 that span more than 0.25 degrees of longitude are
        // resampled at ten points per degree. Limit0 is 85 degrees, lowered for arcs longer than
        // 150 degrees: sd = 160 degrees gives lon_2 = 100 degrees and Limit0 = 85 - (200 -
        // 150)/30*15 = 60 degrees.
        if(sd.val > (150.0*ang_d))
          Limit0 = Limit0 - (lon_2 * 2.0 - 150.0 * ang_d) / (30.0 * ang_d) * (15.0 * ang_d);
        Limit1 = 0.25*ang_d;

        k = 0;
        for(i = 0; i < j; i++) {
          lt = Math.Abs(coord1[i,1]);
          l = Math.Abs(PeMath.delta(coord1[i,0] - coord1[(i + 1),0]));
          if(lt > Limit0 && l > Limit1) {
            n_points = (int) (l / ang_d * (double)10.0 + 1.0);
            coord3 = new double[n_points,2];
            if(coord3 == null) return null;
            PeLineType.geodesic_densify_segment(a, 0.0, coord1[i,0], coord1[i,1], coord1[(i + 1),0], coord1[(i + 1),1], coord3, 0.0, n_points);
            // Dropping the last resampled point avoids repeating the start of the next segment.
            // For a segment spanning 2 degrees, 21 points are computed and 20 are kept.
            n_points--;
            for(m = 0; m < n_points; m++) {
              coord2[k,0] = coord3[m,0];
              coord2[k,1] = coord3[m,1];
              k++;
            }
            coord3 = null;
          }
          else {
            coord2[k,0] = coord1[i,0];
            coord2[k,1] = coord1[i,1];
            k++;
          }
        }
        coord2[k,0] = coord1[j,0];
        coord2[k,1] = coord1[j,1];
        k++;
        nump = k - 1;

	      for(i = 0; i < nump; i++) {
		      coord1[i,0] = coord2[i,0];
		      coord1[i,1] = coord2[i,1];
        }

        // Cap about p1: it starts 90 degrees from the azimuth toward p2, and 18 points at
        // 10-degree steps sweep 170 degrees at distance siz.
        PeLineType.geodesic_distance(a, 0.0, hhlim, phi_p1.val, bblim, phi_p2.val, null, az, null);
        az.val = PeMath.delta(az.val + PeDefs.PE_PI2);

        dt = 10.0 * ang_d;
        k = 0;
        for (i = 0; i < 18; i++) {
	        PeLineType.geodesic_coordinate(a, 0.0, hhlim, phi_p1.val, siz, az.val, d2, d3);
	        coord2[k,0] = d2.val;
	        coord2[k,1] = d3.val;
	        k++;
	        az.val += dt;
        }
        j = nump - 1;
        // One side of the strip: each arc point is offset by siz at 90 degrees less than its
        // azimuth toward p2.
        for (i = 0; i < j; i++) {
	        PeLineType.geodesic_distance(a, 0.0, coord1[i,0], coord1[i,1], bblim, phi_p2.val, null, az, null);
	        PeLineType.geodesic_coordinate(a, 0.0, coord1[i,0], coord1[i,1], siz, PeMath.delta(az.val - PeDefs.PE_PI2), d2, d3);
	        coord2[k,0] = d2.val;
	        coord2[k,1] = d3.val;
	        k++;
        }

        // The cap about p2 is built the same way from the azimuth toward p1. The other side then
        // walks the arc backwards, offset from each point's azimuth toward p1.
        PeLineType.geodesic_distance(a, 0.0, bblim, phi_p2.val, hhlim, phi_p1.val, null, az, null);
        az.val = PeMath.delta(az.val + PeDefs.PE_PI2);
        for (i = 0; i < 18; i++) {
	        PeLineType.geodesic_coordinate(a, 0.0, bblim, phi_p2.val, siz, az.val, d2, d3);
	        coord2[k,0] = d2.val;
	        coord2[k,1] = d3.val;
	        k++;
	        az.val += dt;
        }
        for (i = j; i > 0; i--) {
	        PeLineType.geodesic_distance(a, 0.0, coord1[i,0], coord1[i,1], hhlim, phi_p1.val, null, az, null);
	        PeLineType.geodesic_coordinate(a, 0.0, coord1[i,0], coord1[i,1], siz,PeMath.delta(az.val - PeDefs.PE_PI2), d2, d3);
	        coord2[k,0] = d2.val;
	        coord2[k,1] = d3.val;
	        k++;
        }

        // The ring is closed by repeating its first point before the seam is corrected.
        coord2[k,0] = coord2[0,0];
        coord2[k,1] = coord2[0,1];
        k++;
        nump = k;
        d2.val = coord2[0,0];
        d3.val = coord2[0,1];

	      k = 0;
        coord1[k,0] = d2.val;
        coord1[k,1] = d3.val;
        k++;
        for(i = 1; i < nump; i++) {
          d2.val = coord2[i,0];
          d3.val = coord2[i,1];

          // correct poles and repeated looping.
          l = Math.Abs(d2.val - coord1[(k-1),0]);
          // A longitude jump of more than pi between consecutive points means the ring crossed the
          // ±pi seam. Points are inserted along the seam up to the pole latitude rz*pi/2 on the
          // current point's side, across the pole edge and back, so the ring encloses that pole.
          if(l > Math.PI) {
            rz = (PeMacros.PE_SGN(1,d3.val) > 0 ? 1.0 : -1.0);
            if(PeMacros.PE_EQ(Math.Abs(d2.val), Math.PI)) {
              coord1[k,0] = rz * -Math.PI;
              coord1[k,1] = d3.val;
              k++;
              coord1[k,0] = rz * -Math.PI;
              coord1[k,1] = rz * PeDefs.PE_PI2;
              k++;
              coord1[k,0] = rz * Math.PI;
              coord1[k,1] = rz * PeDefs.PE_PI2;
              k++;
              coord1[k,0] = rz * Math.PI;
              coord1[k,1] = d3.val;
              k++;
            } else if(PeMacros.PE_EQ(Math.Abs(coord1[(k-1),0]), Math.PI)) {
              coord1[(k-1),0] = rz * -Math.PI;
              r = coord1[(k-1),1];
              coord1[k,0] = rz * -Math.PI;
              coord1[k,1] = rz * PeDefs.PE_PI2;
              k++;
              coord1[k,0] = rz * Math.PI;
              coord1[k,1] = rz * PeDefs.PE_PI2;
              k++;
              coord1[k,0] = rz * Math.PI;
              coord1[k,1] = r;
              k++;
              coord1[k,0] = d2.val;
              coord1[k,1] = d3.val;
              k++;
            } else {
              // When neither point lies on the seam, the inserted seam points use whichever of the
              // two latitudes is closer to the equator.
              r =  (Math.Abs(d3.val) < Math.Abs(coord2[(i-1),1])) ? d3.val : coord2[(i-1),1];
              coord1[k,0] = rz * -Math.PI;
              coord1[k,1] = r;
              k++;
              coord1[k,0] = rz * -Math.PI;
              coord1[k,1] = rz * PeDefs.PE_PI2;
              k++;
              coord1[k,0] = rz * Math.PI;
              coord1[k,1] = rz * PeDefs.PE_PI2;
              k++;
              coord1[k,0] = rz * Math.PI;
              coord1[k,1] = r;
              k++;
              coord1[k,0] = d2.val;
              coord1[k,1] = d3.val;
              k++;
            }
          } else {
            coord1[k,0] = d2.val;
            coord1[k,1] = d3.val;
            k++;
          }
        }
        nump = k;
        // The last stored point is overwritten with the first, so the corrected ring stays closed.
        coord1[(k-1),0] = coord1[0,0];
        coord1[(k-1),1] = coord1[0,1];

        // Adding w undoes the shift to meridian 0.
        for(k = 0; k < nump; k++) {
          coord2[k,0] = coord1[k,0] + w;
          coord2[k,1] = coord1[k,1];
        }


        c1_flag = false;
        c2_flag = false;
        // c1_flag turns true at the first positive longitude, and c2_flag only at a negative
        // longitude after it. Both together give replicate 3, c1_flag alone gives 2, and otherwise
        // the value is 1.
        for(i = 0; i < nump; i++) {
          if(c1_flag) {
            if(c2_flag)
              break;
          }
          if(!c1_flag)
            c1_flag = ((coord2[i,0] > 0.0)? true: false);
          else {
            if(!c2_flag)
              if(coord2[i,0] < 0.0)
                c2_flag = ((coord2[i,0] < 0.0)? true: false);
          }
        }
        if(c1_flag && c2_flag != false)
          replicate = 3;
        else
          replicate = (c1_flag ? 2 : 1);
      }

      // The result is a single ring of nump points copied out of the work buffer.
      phor = new PeHorizon[1];
      if(phor != null) {
        phor[0] = new PeHorizon();
        phor[0].nump = 1;
        phor[0].kind = kind;
        phor[0].inclusive = inclusive;
        phor[0].replicate = replicate;
        phor[0].size = nump;

        phor[0].coord = new double[phor[0].size,2];
        if(phor[0].coord != null) {
          for(i = 0; i < nump; i++) {
            phor[0].coord[i,0] = coord2[i,0];
            phor[0].coord[i,1] = coord2[i,1];
          }
        } 
        else phor = null;
      }
      return phor;
    }

    /// <summary>
    /// Returns null when the geographic horizon is null. Otherwise it returns one ring in projected
    /// coordinates marked kind 1, inclusive 1, replicate 0.
    /// </summary>
    internal static PeHorizon[] horizonPCS( double[] sph, double[] parm)
    {
      PeHorizon[] phor = null;	      // Returned horizons.  Contains one PeHorizon
	    PeHorizon[] phor2 = null;
	    int i, j, nn;
	    phor2 = horizonGCS(sph, parm);
	    if(phor2 != null) {
		    nn = phor2[0].size;
		    phor = new PeHorizon[1];
		    // Create a PeHorizon struct.
		    if(phor != null) {
			    phor[0] = new PeHorizon();
			    phor[0].nump = 1;
			    phor[0].kind = 1;
			    phor[0].inclusive = 1;
			    phor[0].replicate = 0;
			    phor[0].size = nn;

			    phor[0].coord = new double[phor[0].size, 2];
			    if(phor[0].coord != null) {
				    // Copies the geographic ring backwards, from its last point down to index 1;
				    // index 0 is left out because the last point repeats it.
				    j = nn - 1;
				    i = 0;
				    while(j > 0) {
					    phor[0].coord[i, 0] = phor2[0].coord[j, 0];
					    phor[0].coord[i, 1] = phor2[0].coord[j, 1];
					    j--;
                        // When a copied point lies on latitude ±pi/2 and the next source point has
                        // the same latitude, that source point is skipped and slot i is
                        // overwritten on the next pass. As a result, a pair of consecutive points
                        // on one pole latitude is dropped.
                        if(PeMacros.PE_EQ(Math.Abs(phor[0].coord[i, 1]), Math.PI/2) && PeMacros.PE_EQ(phor[0].coord[i, 1], phor2[0].coord[j, 1]))
						    j--;
					    else
						    i++;
				    }
                    // Closes the ring with its first point, and size shrinks to the points kept.
                    phor[0].coord[i, 0] = phor[0].coord[0, 0];
                    phor[0].coord[i, 1] = phor[0].coord[0, 1];
				    phor[0].size = i + 1;
			    }
		    }
		    phor2[0].coord = null;
        }

	    // The forward projection runs in place on the reversed ring.
	    if(phor != null ) PePrjTwoPointEquidistant.forward(sph, parm, phor[0].size, phor[0].coord, null, null);
	    return phor;
    }

    internal static int defaults(PeParameter[] parms)
    {
      parms[0] = PeParmList.getParameter(100001);
      parms[1] = PeParmList.getParameter(100002);
      parms[8] = PeParmList.getParameter(100013);
      parms[9] = PeParmList.getParameter(100014);
      parms[3] = PeParmList.getParameter(100023);
      parms[4] = PeParmList.getParameter(100024);
      // Returns six, the count of slots filled.
      return 6;
    }

    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
    {
      return PeHznHotine.pcsinfo(pcsinfo, projcs, sph, ang, parm);
    } // end pcsinfo
  } // end PeHznTwoPointEquidistant
} // end namespace
