namespace ESRI.ArcGIS.PE
{
	/*<summary>Set of routines specific to the <c>PeHorizonGC</c> class.
	* 
	* <para>Methods:
	* 		<list type="">
	* 		<item>circleSetup </item>
	* 		<item>normalCylindrical </item>
	* 	</list>
	* 	</para>	
	* <para>Also make use of the <c>PeHorizon</c> methods described in PeHorizon.cs.</para>
	* </summary>
	*/
	class PeHorizonGCSrtns
	{
/*
  circleSetup()
    
  Setup an "inclusive" horizon for a normalized great circle projection.
  The initial horizon may be replicated in longitude 
  by 360 or -360 degrees if   -HALFPI < lamc < HALFPI
  
  returns: 
	the horizon array, or null
*/
		internal static PeHorizon[] circleSetup(
			 double	a, double		e2,
			 double	lamc, double	phic,
			 double	sigma_include,
			 double	delta_degrees)
		{
			// Angles are in radians: lamc and phic give the circle centre and sigma_include its
			// angular radius. delta_degrees is the azimuth step between boundary samples, in
			// degrees.
			PeHorizon[] horizon = null;
			const double two_pi	= PeDefs.PE_PI + PeDefs.PE_PI;
			const double dtor		= PeDefs.PE_PI/180.0;

			double x, y, phi, lam;
			double baz, rlon1, rlat1;
			int repeat = 0;
			int i;
			double[,] tmp = null;

			// Normalize the centre first, because the replicate choice and the half-turn
			// unwrapping below both compare against this value.
			lamc = PeMath.delta(lamc);
			/*  special case for polar aspects */
			if( PeMacros.PE_EQ(PeMacros.PE_ABS(phic), PeDefs.PE_PI2) )
			{
				double phit;
				double phib;
				// A circle centred on a pole is the latitude band between that pole and the pole
				// minus sigma_include. Example: phic = +HALFPI and sigma_include = 0.5 give
				// latitudes 1.0708 to HALFPI.
				if (phic > 0) {phit = PeDefs.PE_PI2; phib = PeDefs.PE_PI2-sigma_include;}
				else {phit = -PeDefs.PE_PI2+sigma_include; phib = -PeDefs.PE_PI2;}

				// The band spans two full turns of longitude plus a 2e-7 margin on each side,
				// which is why replicate stays 0.
				x = -two_pi-0.0000002;
				y = two_pi+0.0000002;
				horizon = new PeHorizon[1];
				if (horizon != null)
				{
				  horizon[0] = new PeHorizon();
				  horizon[0].nump = 1;
				  horizon[0].kind = PeDefs.PE_HORIZON_RECT;
				  horizon[0].inclusive = 1;
				  horizon[0].replicate = 0;	
				  horizon[0].size = 2;
				  horizon[0].coord = new double[horizon[0].size,2];
				  if (horizon[0].coord != null)
				  {
				    // A simple horizon is a box stored as two corners: row 0 is the west-south
				    // corner and row 1 the east-north corner.
				    horizon[0].coord[0,0] = x;  horizon[0].coord[0,1] = phib;
				    horizon[0].coord[1,0] = y;  horizon[0].coord[1,1] = phit;
				  }
				  else
				    horizon = null;
				}
				return horizon;
			}

			/*  special case for equatorial */
			if( PeMacros.PE_EQ(sigma_include, PeDefs.PE_PI2) &&
				PeMacros.PE_ZERO(phic) )
			{
				/* Do it analytically: hemisphere across the central meridian: */
				double lam_left, lam_right;

				// An equatorial hemisphere is bounded by the meridians lamc-HALFPI and lamc+HALFPI
				// over the full latitude range. For example, lamc = 0.3 gives -1.2708 to 1.8708.
				phi = PeDefs.PE_PI2;
				lam = -PeDefs.PE_PI2;
				x = lamc-PeDefs.PE_PI2;
				y = lamc+PeDefs.PE_PI2;

				/* note y == x+FI_PI; */
				if (PeMacros.PE_ABS(lamc) < PeDefs.PE_PI2) repeat = 3;
				else
				{
				  if (lamc < 0) {
				    repeat = 1;
				  }  /* entire position curve is to the left of the horizon */
				  else repeat = 2; 
				}
				horizon = new PeHorizon[1];
				if (horizon != null)
				{
				  horizon[0] = new PeHorizon();
				  horizon[0].nump = 1;
				  horizon[0].kind = PeDefs.PE_HORIZON_RECT;
				  horizon[0].inclusive = 1;
				  horizon[0].replicate = repeat;
				  horizon[0].size = 2;
				  horizon[0].coord = new double[horizon[0].size,2];
				  if (horizon[0].coord != null)
				  {
				    // Here lam holds the southern latitude -HALFPI and phi the northern one,
				    // matching the corner layout.
				    horizon[0].coord[0,0] = x;	horizon[0].coord[0,1] = lam;
				    horizon[0].coord[1,0] = y;	horizon[0].coord[1,1] = phi;
				  }
				  else
				    horizon = null;
				}
				return horizon;
			}

			// jmax is the rounded number of azimuth samples per turn; delta_degrees = 5 gives 72.
			// delta_degrees must be positive.
			double delta = delta_degrees*dtor;/* change to radians */
			double az;
			int jmax = (int) (360.0/delta_degrees+0.5);
			/*
			 * Now here is where it really gets complicated, we may need to
			 * cross over the polar regions;
			 */
			tmp = new double[jmax+10,2];
			if (tmp == null)
			{
				return horizon;
			}
			PeDouble temporary_az1 = new PeDouble();
			PeDouble temporary_distance = new PeDouble();
			PeDouble temporary_lon = new PeDouble();
			PeDouble temporary_lat = new PeDouble();

			// az is a latitude. The circle reaches a pole exactly when |phic| equals it, misses
			// the pole below it and contains the pole above it. Example: sigma_include = 0.5 gives
			// az = 1.0708.
			az = PeMacros.PE_ABS(PeDefs.PE_PI2-sigma_include);
			bool outside = false;
			// A circle larger than a hemisphere is traced around the antipode instead, and the
			// result is marked exclusive at the end.
			if (sigma_include > PeDefs.PE_PI2)
			{ /* The circle is larger than a hemisphere: use the opposite
				 center and make the horizon exclusive at the end. */
				outside = true;
				sigma_include -= PeDefs.PE_PI2;
				lamc = PeMath.delta(lamc+PeDefs.PE_PI);
				phic = -phic;
			}
			// These are captured after the possible flip, so every sample is taken around the
			// centre actually traced.
			rlon1 = lamc;  rlat1 = phic;

			// The arc between latitude az and HALFPI spans sigma_include, or PI - sigma_include
			// for a flipped circle. Its ground length becomes the distance used for every boundary
			// sample.
			PeLineType.geodesic_distance(a, e2, 0.0, az, 0.0, PeDefs.PE_PI2,
							temporary_distance, temporary_az1, null);

			if( PeMacros.PE_EQ(PeMacros.PE_ABS(phic), az) )
			{ /* Entire circle touches a pole and
				  has to get divided. */
				x = lamc-PeDefs.PE_PI2;
				y = lamc+PeDefs.PE_PI2;

				horizon = new PeHorizon[1];
				horizon[0] = new PeHorizon();
				if (horizon[0] != null)
				{
				  if (phic > 0)
				  {
				    tmp[0,0] = y; tmp[0,1] = PeDefs.PE_PI2;
				    // Azimuth 0 points at the pole, which the explicit pole points replace, so
				    // samples run from i = 1 to jmax-2. With jmax = 72 the outline gets 73 points.
				    jmax = jmax-1;
				    for (i = 1; i < jmax; i++)
				    {
				      temporary_az1.val = i*delta;
				      PeLineType.geodesic_coordinate(a, e2, rlon1, rlat1,
						 temporary_distance.val, temporary_az1.val, temporary_lon, temporary_lat);
				      // Keep each longitude within half a turn of lamc so the outline does not
				      // jump across the ±PI line. Example: lamc = 3.0 with a sample at -3.0 gives
				      // baz = -6.0, and the sample moves to 3.2832.
				      baz = temporary_lon.val-lamc;
				      if (PeMacros.PE_ABS(baz) > PeDefs.PE_PI)
				      {
				          /* Keep the longitude within half a turn
				             of the center of the projection */ 
				          if (baz > 0)
				            temporary_lon.val = temporary_lon.val-two_pi;
				          else
				            temporary_lon.val = temporary_lon.val+two_pi;
				      }
				      tmp[i,0] = temporary_lon.val;  tmp[i,1] = temporary_lat.val;
				    }
				    // Close the outline along the pole, from lamc-HALFPI back to the starting pole
				    // point at lamc+HALFPI.
				    tmp[jmax,0] = x;  tmp[jmax,1] = PeDefs.PE_PI2;
				    ++jmax;
				    tmp[jmax,0] = y;  tmp[jmax,1] = PeDefs.PE_PI2;
				    ++jmax;
				  }
				  else
				  {
				    tmp[0,0] = x;  tmp[0,1] = -PeDefs.PE_PI2;
				    jmax = jmax-1;
				    for (i = 1; i < jmax; i++)
				    {
				      // Offsetting the azimuth by -PI starts the sweep pointing at the south pole.
				      temporary_az1.val = i*delta-PeDefs.PE_PI;
				      PeLineType.geodesic_coordinate(a, e2, rlon1, rlat1,
							temporary_distance.val, temporary_az1.val, temporary_lon, temporary_lat);
				      baz = temporary_lon.val-lamc;
				      if (PeMacros.PE_ABS(baz) > PeDefs.PE_PI)
				      {
				          /* Keep the longitude within half a turn
				             of the center of the projection */ 
				          if (baz > 0)
				            temporary_lon.val = temporary_lon.val-two_pi;
				          else
				            temporary_lon.val = temporary_lon.val+two_pi;
				      }
				      tmp[i,0] = temporary_lon.val;  tmp[i,1] = temporary_lat.val;
				    }
				    tmp[jmax,0] = y;    tmp[jmax,1] = -PeDefs.PE_PI2;
				    ++jmax;
				    tmp[jmax,0] = x;  tmp[jmax,1] = -PeDefs.PE_PI2;
				    ++jmax;
				  }

				  if (PeMacros.PE_ABS(lamc) < PeDefs.PE_PI2)
				    repeat = 3;
				  else
				  {
				    if (lamc < 0) {
				      repeat = 1;
				    }	/* entire circle is to the left of the repeat meridian */
				    else repeat = 2;
				  }
				  horizon[0].nump = 1;
				  // A complex horizon stores the outline vertices in order instead of two corners.
				  horizon[0].kind = PeDefs.PE_HORIZON_POLY;
				  horizon[0].inclusive = 1;
				  horizon[0].replicate = repeat;
				  horizon[0].size = jmax;
				  horizon[0].coord = new double[horizon[0].size,2];
				  if (horizon[0].coord != null)
				  {
				    for (i = 0; i < jmax; i++)
				    {
				      horizon[0].coord[i,0] = tmp[i,0];	horizon[0].coord[i,1] = tmp[i,1];
				    }
				  }
				  else
				    horizon = null;
				}
			}
			else if (PeMacros.PE_ABS(phic) < az)
			{ /* The circle doesn't reach a pole */
				horizon = new PeHorizon[1];
				horizon[0] = new PeHorizon();
				if (horizon[0] != null)
				{
				  for (i = 0; i < jmax; i++)
				  {
				    temporary_az1.val = i*delta;
				    PeLineType.geodesic_coordinate(a, e2, rlon1, rlat1,
						      temporary_distance.val, temporary_az1.val, temporary_lon, temporary_lat);
				    baz = temporary_lon.val-lamc;
				    if (PeMacros.PE_ABS(baz) > PeDefs.PE_PI)
				    {
				        if (baz > 0)
				          temporary_lon.val = temporary_lon.val-two_pi;
				        else
				          temporary_lon.val = temporary_lon.val+two_pi;
				    }
				    tmp[i,0] = temporary_lon.val;	tmp[i,1] = temporary_lat.val;
				  }
				  i = jmax;
				  // Repeat the first sample so the ring is closed; the size becomes jmax+1.
				  tmp[i,0] = tmp[0,0];	tmp[i,1] = tmp[0,1];
				  jmax = jmax+1;
				  if (PeMacros.PE_ABS(lamc) < PeDefs.PE_PI2)
				    repeat = 3;
				  else
				  {
				    if (lamc < 0) {
				      repeat = 1;
				    }	/* entire circle is to the left of the repeat meridian */
				    else repeat = 2;
				  }
				  horizon[0].nump = 1;
				  horizon[0].kind = PeDefs.PE_HORIZON_POLY;
				  horizon[0].inclusive = 1;
				  horizon[0].replicate = repeat;
				  horizon[0].size = jmax;
				  horizon[0].coord = new double[horizon[0].size,2];
				  if (horizon[0].coord != null)
				  {
				    for (i = 0; i < jmax; i++)
				    {
				      horizon[0].coord[i,0] = tmp[i,0];	horizon[0].coord[i,1] = tmp[i,1];
				    }
				  }
				  else
				    horizon = null;
				}
			}
			else if (PeMacros.PE_ABS(phic) > az)
			{ /* The far side is still inside the circle,
				   so we have to divide the region along the
				   meridian. This is a horrible burden because we have
				   to calculate the exact values of where the horizon
				   crosses the +-180 lon line.
				   This is done by simply evaluating the range of the
				   longitude values from 0 to 359, select the maximum
				   and minimum values and then from that, reform the
				   horizon in two parts.

				   It would be much easier if we knew to start the loop
				   at the exact right place, but we don't exactly so we
				   have to find out first, i.e., we don't know exactly
				   where the -180 occurs is az is changed.
				*/
				double xmax,xmin;
				double[,] rtmp = null;
				// This buffer holds the outline rebuilt from copies shifted by -two_pi, 0 and
				// +two_pi, plus the pole corners. It is sized at twice the sample buffer.
				rtmp = new double[(jmax+10)*2,2];
				if (rtmp == null)
				{
					return horizon;
				}
				horizon = new PeHorizon[1];
				horizon[0] = new PeHorizon();
				if (horizon[0] != null)
				{
				  double S, T, FS;
				  int jmaxgtmin = 0;
				  int jltmax = 0;
				  int jjmin = 0;
				  int jjmax = 0;
				  int it, jpnt,k;

				  // Here the south pole lies inside the circle. Longitudes are not unwrapped in
				  // this loop, so their extremes and the indices of those extremes can be found.
				  if (phic < 0)
				  { /* southern portion includes pole;
					  northern is part of a band */
				    xmax = -99999.0;
				    xmin = 99999.0;
				    for (i = 0; i < jmax; i++)
				    {
				      temporary_az1.val = i*delta;
				      PeLineType.geodesic_coordinate(a, e2, rlon1, rlat1,
						      temporary_distance.val, temporary_az1.val, temporary_lon, temporary_lat);
				      tmp[i,0] = temporary_lon.val;	tmp[i,1] = temporary_lat.val;
				      if (temporary_lon.val > xmax)
				            {
				              xmax = temporary_lon.val;
				              jmaxgtmin = i;  /* save index to transition point
				                             for use below in the north
				                             calc. */
				            }
				      if (temporary_lon.val < xmin)
				            {
				              xmin = temporary_lon.val;
				              jltmax = i;     /* save index to transition point
				                             for use below in the south
				                             calc. */
				          }
				    }

				    // Rotate the samples to start at the minimum-longitude sample, wrapping round
				    // to end at the maximum-longitude one.
				    it = 0;
				    /* Starting just past the minimum point and going
				       around the contour to just past the position of
				       the maximum point, fill the temporary array with
				       that portion. */
				    for (i = jltmax; i < jmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0];	rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    if (it < jmax)
				    {
				      for (i = 0; i <= jmaxgtmin; i++)
				      {
				        rtmp[it,0] = tmp[i,0];	rtmp[it,1] = tmp[i,1];
				        ++it;
				      }
				    }

				    // With these starting values, the pass finds jjmin, the negative longitude
				    // closest to 0, and jjmax, the positive one closest to 0, on either side of
				    // the zero crossing.
				    xmin = -99999.0;
				    xmax = 99999.0;
				    for (i = 0; i < jmax; i++)
				    {
				      tmp[i,0] = rtmp[i,0];	tmp[i,1] = rtmp[i,1];
				      if (tmp[i,0] < 0 && tmp[i,0] > xmin)
				            {
				              xmin = tmp[i,0];
				              jjmin = i;
				          }
				      if (tmp[i,0] > 0 && tmp[i,0] < xmax)
				            {
				              xmax = tmp[i,0];
				              jjmax = i;
				          }
				    }
				    /* Fill in the horizon 'by hand'.
				       Anti-clockwize from bottom centre,
				       -360 degree lon line. */
				    rtmp[0,0] = -two_pi;	rtmp[0,1] = -PeDefs.PE_PI2;
				    it = 1;
				    rtmp[it,0] = -two_pi;
				    // This finds the latitude where the outline crosses longitude 0. It is taken
				    // directly when the next sample lies on it, otherwise by linear interpolation.
				    // Example: (-0.1, -0.5) and (0.1, -0.4) give -0.45.
				    if (tmp[jjmin+1,0] == 0)
				    {
				      rtmp[it,1] = tmp[jjmin+1,1];
				      jjmin = jjmin+2;
				    }
				    else
				    {
				      S = tmp[jjmin+1,0]-tmp[jjmin,0];
				      T = tmp[jjmin+1,1]-tmp[jjmin,1];
				      FS = T/S;
				      rtmp[it,1] = tmp[jjmin,1]+FS*-tmp[jjmin,0];
				      ++jjmin;
				    }

				    ++it;
				    for (i = jjmin; i < jmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0]-two_pi;	rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    // Skip the first sample when it does not lie east of the last point written,
				    // so the outline never steps back.
				    if (tmp[0,0] <= rtmp[it-1,0])
				      jpnt = 1;
				    else
				      jpnt = 0;
				    for (i = jpnt; i < jmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0];	rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    if (tmp[0,0]+two_pi <= rtmp[it-1,0])
				      jpnt = 1;
				    else
				      jpnt = 0;
				    for (i = jpnt; i < jjmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0]+two_pi; rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    // Unless the last copied sample lies on longitude 0, close the +two_pi edge at
				    // the crossing latitude found for the -two_pi edge.
				    if (tmp[i-1,0] != 0)
				    {
				      rtmp[it,0] = two_pi;  rtmp[it,1] = rtmp[1,1];
				      ++it;
				    }
				    rtmp[it,0] = two_pi;	rtmp[it,1] = -PeDefs.PE_PI2; ++it;
				    rtmp[it,0] = -two_pi;	rtmp[it,1] = -PeDefs.PE_PI2;
				    // jpnt becomes the point count, including the final corner back at (-two_pi,
				    // south pole).
				    jpnt = it+1;
				  }
				  else
				  { /* northern portion includes pole;
					  southern is part of a band */
				    xmax = -99999.0;
				    xmin = 99999.0;
				    for (i = 0; i < jmax; i++)
				    {
				      // The north-pole case mirrors the south: the sweep starts at azimuth PI and
				      // the outline is built from +two_pi westward.
				      temporary_az1.val = i*delta+PeDefs.PE_PI;
				      PeLineType.geodesic_coordinate(a, e2, rlon1, rlat1,
						      temporary_distance.val, temporary_az1.val, temporary_lon, temporary_lat);
				      tmp[i,0] = temporary_lon.val;	tmp[i,1] = temporary_lat.val;
				      if (temporary_lon.val > xmax)
				            {
				              xmax = temporary_lon.val;
				              jmaxgtmin = i;
				            }
				      if (temporary_lon.val < xmin)
				            {
				              xmin = temporary_lon.val;
				              jltmax = i;
				          }
				    }

				    it = 0;
				    for (i = jmaxgtmin; i < jmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0];	rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    if (it < jmax)
				    {
				      for (i = 0; i <= jltmax; i++)
				      {
				        rtmp[it,0] = tmp[i,0];	rtmp[it,1] = tmp[i,1];
				        ++it;
				      }
				    }

				    xmin = -99999.0;
				    xmax = 99999.0;
				    for (i = 0; i < jmax; i++)
				    {
				      tmp[i,0] = rtmp[i,0];	tmp[i,1] = rtmp[i,1];
				      if (tmp[i,0] < 0 && tmp[i,0] > xmin)
				            {
				              xmin = tmp[i,0];
				              jjmin = i;
				          }
				      if (tmp[i,0] > 0 && tmp[i,0] < xmax)
				            {
				              xmax = tmp[i,0];
				              jjmax = i;
				          }
				    }
				    /* Having filled the central portion of the horizon,
				       fill in the +360 to (0 going CCW) to the pole portion.
				       The North Pole Hemisphere Chart. */
				    rtmp[0,0] = two_pi; rtmp[0,1] = PeDefs.PE_PI2;
				    it = 1;
				    rtmp[it,0] = two_pi;
				    if (tmp[jjmax+1,0] == 0)
				    {
				      rtmp[it,1] = tmp[jjmax+1,1];
				      jjmax = jjmax+2;
				    }
				    else
				    {
				      // This is the same zero-crossing interpolation, taken from the positive side
				      // of longitude 0.
				      S = tmp[jjmax,0]-tmp[jjmax+1,0];
				      T = tmp[jjmax,1]-tmp[jjmax+1,1];
				      FS = T/S;
				      rtmp[it,1] = tmp[jjmax,1]+FS*-tmp[jjmax,0];
				      ++jjmax;
				    }

				    ++it;
				    for (i = jjmax; i < jmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0]+two_pi;	rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    if (tmp[0,0] >= rtmp[it-1,0])
				      jpnt = 1;
				    else
				      jpnt = 0;
				    for (i = jpnt; i < jmax; i++)
				    {
				      rtmp[it,0] = tmp[i,0];	rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    if (tmp[0,0]-two_pi >= rtmp[it-1,0])
				      jpnt = 1;
				    else
				      jpnt = 0;
				    for (i = jpnt; i < jjmin; i++)
				    {
				      rtmp[it,0] = tmp[i,0]-two_pi; rtmp[it,1] = tmp[i,1];
				      ++it;
				    }
				    if (tmp[i-1,0] != 0)
				    {
				      rtmp[it,0] = -two_pi; rtmp[it,1] = rtmp[1,1];
				      ++it;
				    }
				    rtmp[it,0] = -two_pi;	rtmp[it,1] = PeDefs.PE_PI2; ++it;
				    rtmp[it,0] = two_pi;	rtmp[it,1] = PeDefs.PE_PI2;
				    jpnt = it+1;
				  }
				  horizon[0].nump = 1;
				  horizon[0].kind = PeDefs.PE_HORIZON_POLY;
				  horizon[0].inclusive = 1;
				  // The outline already spans -two_pi to +two_pi, so replicate stays 0.
				  horizon[0].replicate = 0;
				  horizon[0].size = jpnt;
				  horizon[0].coord = new double[horizon[0].size,2];
				  if (horizon[0].coord != null)
				  {
				    for (k = 0; k < jpnt; k++)
				    {
				      horizon[0].coord[k,0] = rtmp[k,0];	horizon[0].coord[k,1] = rtmp[k,1];
				    }
				  }
				  else
				    horizon = null;
				}
			}

			if (horizon[0] != null)
			{
				// For a flipped circle the outline surrounds the excluded area, so the horizon
				// becomes exclusive.
				if (outside)
					horizon[0].inclusive = 0;
			}

			return horizon;
		}



/*
  normalCylindrical()

  Setup an "inclusive" horizon for a normalized great cylindrical 
  projection. The horizon covers a full turn of longitude and may be
  replicated in longitude.
  
  returns: 
	the horizon array, or null
*/
		internal static PeHorizon[] normalCylindrical(double[] sph, double[] parm)
		{
			PeHorizon[] horizon = null;

			double lamC;
			double twopi = 2*PeDefs.PE_PI;
			double fixed_long;
			double x = 0.0, y = 0.0;
			int repeat = 0;

			lamC = parm[2];

			// After normalizing, the fixed longitude is the meridian half a turn from lamC. lamC =
			// 0.5 gives -2.6416, and lamC = 0 gives PI.
			lamC = PeMath.delta(lamC);
			/* To ensure inclusivity we have to locate the central meridian
			  on the PeHorizon. We may safely ignore the false origin because
			  it is taken care of within the projection function.

			  The fixed longitude is the meridian opposite the central
			  meridian, which PeMath.delta keeps within range.

			  Also, we might as well turn on the "replicate" flag to ensure
			  a repeated projection through the next closest fixed longitude 
			  along the axis of the origin.
			*/
			fixed_long = (lamC>0)?(-PeDefs.PE_PI+lamC):(PeDefs.PE_PI+lamC);

			/* Set the bounds of the horizon based on the value of fixed longitude */

			if (PeMacros.PE_ABS(fixed_long) <= 2e-07)
			{ /* fixed longitude  == 0 */
				// The bounds sit 2e-7 inside one full turn beginning at the fixed longitude. For
				// fixed_long = 0 (lamC at ±PI) this is 2e-7 to two_pi - 2e-7.
				x = fixed_long + 2e-07; 
				y = fixed_long + twopi - 2e-07;
				repeat = 2;
			}
			else if (fixed_long < 0)
			{
				// Example: lamC = 0.5 gives fixed_long = -2.6416, so longitudes run from about
				// -2.6416 to 3.6416.
				x = fixed_long + 2e-07; 
				y = fixed_long + twopi - 2e-07;
				repeat = 3;
			}
			else if (fixed_long > 0)
			{
				// A positive fixed longitude ends the turn there instead; lamC = 0 gives about -PI
				// to PI.
				x = fixed_long - twopi + 2e-07;
				y = fixed_long - 2e-07;
				repeat = 3;
			}

			/* Setup the horizon */
			horizon = new PeHorizon[1];
			if (horizon != null)
			{
				horizon[0] = new PeHorizon();
				horizon[0].nump = 1;
				horizon[0].kind = PeDefs.PE_HORIZON_RECT;
				horizon[0].inclusive = 1;
				horizon[0].replicate = repeat;	
				horizon[0].size = 2;
				horizon[0].coord = new double[horizon[0].size,2];
				if (horizon[0].coord != null)
				{
					// Latitude covers the full range from pole to pole.
					horizon[0].coord[0,0] = x;  horizon[0].coord[0,1] = -PeDefs.PE_PI2;
					horizon[0].coord[1,0] = y;  horizon[0].coord[1,1] = PeDefs.PE_PI2;
				}
				else
					horizon = null;
			}

			return horizon;
		} // normalCylindrical

	} // PeHorizonGCSrtns
}
