/*
 * Builds the geographic and projected horizons of the Berghaus Star projection. It registers them
 * in a list entry, together with parameter defaults and pole facts. Polar aspects are passed to
 * the north- and south-polar classes, and all other aspects are built here. horizonGCS works in
 * rectifying latitude, and all of its geodesic calls use a_ar and 0.0. It traces each sector
 * border from its corner, 90° from the center, to the antipode of the center, then widens each
 * border into a thin excluded strip. It adds a small ring around the antipode, plus a pole band
 * for negative latitudes. It then rotates everything to the central meridian, picks replication
 * flags and converts latitudes back. horizonPCS draws the star outline in geographic coordinates
 * and projects it after writing the north polar aspect into the caller's parameter array.
 */
using System;


namespace ESRI.ArcGIS.PE {


/*
 * Berghaus Star horizon functions
 */


internal class PeHznBerghausStar {

/*-------------------------------------------------------*/
internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)

{
	const double Pi = Math.PI;
	const double epsln6 = 2.0e-7;
	PeHorizon[] hznptr = null;

	/*
	 * Berghaus Star is a compound projection of 5 sectors. In the polar
	 * aspects it is the Azimuthal Equidistant projection divided into
	 * 5 sectors. We let the polar aspect routines do all of the work.
	 */

	double central = parm [(int)PeDefs.PE_PARM_LAMC];
	double lat0 = parm [(int)PeDefs.PE_PARM_PHIC];
	double d2r = 0.017453292519943295;

	// A lat0 within PE_EQ tolerance of ±π/2 counts as polar. A positive value goes to the
	// north-polar routine and a negative one to the south-polar routine, and their horizon set is
	// returned as is.
	if (PeMacros.PE_EQ (PeMacros.PE_ABS (lat0), Pi/2.0))
	{
		hznptr = (lat0 > 0.0) ? PeHznBerghausStarNP.horizonGCS (sph, parm) : PeHznBerghausStarSP.horizonGCS (sph, parm);
		return (hznptr);
	}
	else
	{
		double a, f, a_ar;
		double[] cn = new double[18];	/* rectifying coefficients */
		double[ ,] a1;						 	/* points along a sector border */
		double[,] b1 = new double [6,2];		 	/* the corners which define the sector borders */
		double delta_lon, geo_lon;
		double geo_tol;
		double delta_lat;
		double[] central_meridian_sector = new double[6];
		double a_sin;
		double datum_shift_adjustment;
		double lat_in;
		PeDouble junk1 = new PeDouble(), junk2 = new PeDouble();
		PeDouble az = new PeDouble();

		// Near-polar centers (|lat0| above 85°) use a finer 0.025° step. With 0.1° a full border
		// has 901 points; with 0.025° it has 3601.
		geo_tol = (PeMacros.PE_ABS(lat0) > 85.0 * d2r) ? 0.025 : 0.1;

		a = sph [0];
		f = sph [1];
		a_ar = a;
		// On the ellipsoid the center latitude becomes a rectifying latitude using the
		// coefficients cn. The same cn turns every horizon latitude back at the end, so cn must
		// not change in between.
		if (PeMacros.PE_SPHERE (f)) {
		   lat_in = lat0;
		} else {
		   a_ar = PeMath.rect_r (a, f);
		   PeMath3.mu_rectifying_constants (f, cn, 3);
		   lat_in = PeMath3.phi_to_mu_wconst (f, lat0, cn);
		}

		// This is the half-width of each strip and the radius of the antipode ring: 2e-7·50 =
		// 1e-5, an arc of 1e-5 radian on radius a_ar.
		a_sin = a_ar * 2.0E-7 * 50.0;

		int i, last;
		int end_pts;
		bool in_north;

		// A negative rectifying latitude selects eight horizons: five sector strips, an extra
		// border to the north pole (5), the pole band (horz 6) and the antipode ring (7).
		// Otherwise there are six, with the ring at 5 and no band.
		in_north = (lat_in < 0.0);
		last = in_north ? 8 : 6;

		int horz = 0;
		int j, last_horizon_idx, circle;
		if (in_north)
			{
			last_horizon_idx = 5;
			horz = 6;
			circle = 7;
			}
		else
			{
			last_horizon_idx = 4;
			circle = 5;
			}
		

		// These are the sector azimuths measured at the center, 72° apart. In the in_north case
		// the extra border 5 uses azimuth 0, like sector 0.
		central_meridian_sector [0] = 0.0;
		central_meridian_sector [1] = d2r*72.0;
		central_meridian_sector [2] = d2r*-72.0;
		central_meridian_sector [3] = d2r*144.0;
		central_meridian_sector [4] = d2r*-144.0;

		if (in_north)
			central_meridian_sector [5] = 0.0;

		/* compute the corners of our border */
		for (i = 0; i < 5; i++) {
		    // Each corner lies a quarter great circle (π/2·a_ar) from the center (0, lat_in) along
		    // its sector azimuth, so all corners sit 90° from the center.
		    PeLineType.geodesic_coordinate (a_ar, 0.0, 0.0, lat_in, (0.5 * Pi) * a_ar, central_meridian_sector[i], junk1, junk2);
		    b1[i,0] = junk1.val;
		    b1[i,1] = junk2.val;
		}

		// In the in_north case the azimuth-0 corner moves to slot 5, and sector 0 instead starts
		// at the north pole (π, π/2). When lat_in is exactly 0, the first corner's longitude is
		// set to π.
		if (in_north)
			{
		    b1[5,0] = b1[0,0];
		    b1[5,1] = b1[0,1];
		    b1[0,0] = Pi;
		    b1[0,1] = 0.5*Pi;
		}
		else if (lat_in == 0.0)
			{
		    b1[0,0] = Pi;
		}

		hznptr = new PeHorizon[last];
		for (j = 0; j < last; j++)
			{
		    hznptr[j] = new PeHorizon();
			}
		// Each border runs from its corner b1[j] to (a_lon, a_lat). That end point is the antipode
		// of the center, (π, −lat_in), except for the in_north border 5, which ends at the north
		// pole.
		if (hznptr != null) {
	    	for (j = 0; j < ((in_north) ? 6 : 5); j++) {
		    	int npts;
		    	int front, back;
		    	
		    	double a_lon = Pi;
		    	double a_lat = -lat_in;
		    	
		    	// For example, geo_tol 0.1 gives (int)900.5 + 1 = 901 points. In the in_north
		    	// case, borders 0 and 5 instead use one point per geo_tol degree of their latitude
		    	// span, plus one.
		    	npts = (int)(90.0/geo_tol + 0.5)+1;

		    	if (in_north)
					{
					if (j == 5)
			    		{
			    		a_lon = 0.0;
			    		a_lat = 0.5*Pi;
			    		}

					if (j == 0 || j == 5)
			    		{
			    		npts = (int)(PeMacros.PE_ABS(b1[j,1] - a_lat)/(geo_tol*d2r) +0.5)+1;
			    		}

					}

		    	a1 = new double[npts,2];

		    	if (a1 == null) {
					hznptr = null;
					break;
		    		}

		    	end_pts  = npts - 1;
		    	// Strips 0–4 store the corner at both ends and one offset point per side for each
		    	// of the npts−1 later border points, which is 2·npts in all (1802 for npts 901).
		    	// Border 5 has a single tip point in the middle instead, giving 2·npts−1.
		    	int size = (j < 5) ? npts*2 : npts * 2 - 1;

		    	hznptr[j].nump        = last;
		    	hznptr[j].kind        = (int)PeDefs.PE_HORIZON_POLY;
		    	hznptr[j].inclusive   = (int)PeDefs.PE_HORIZON_EXCLUSIVE;
		    	hznptr[j].replicate   = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
		    	hznptr[j].size        = size;
		    	hznptr[j].coord = new double [hznptr[j].size, 2];

		    	if (hznptr[j].coord != null) {
					/* densify the sector border */
					PeLineType.geodesic_densify_segment (a_ar, 0.0, b1[j,0], b1[j,1], a_lon, a_lat, a1, 0.0, npts);

			    	/* set both endpoints to the corner */
			    	hznptr[j].coord[0, 0] = b1[j,0];
			    	hznptr[j].coord[0, 1] = b1[j,1];
			    	hznptr[j].coord[size - 1, 0] = b1[j,0];
			    	hznptr[j].coord[size - 1, 1] = b1[j,1];

		    		if (j < 5) {
			    		/* offset the border to both sides in this sector */
			    		for (i = 1, front = 1, back = size-2; i <= end_pts; i++) {
					    	// The segment azimuth from point i−1 to point i is turned by π. Points
					    	// a_sin away at −90° and +90° from it are then written: the first side
					    	// forward from index 1, the second backward from size−2. The polygon
					    	// therefore goes out along one side of the border and returns along
					    	// the other.
					    	PeLineType.geodesic_distance (a_ar, 0.0, a1[i - 1, 0], a1[i - 1, 1], a1[i, 0], a1[i, 1], null, null, az);

					    	az.val = PeMath.delta (az.val + Pi);

					    	PeLineType.geodesic_coordinate (a_ar, 0.0, a1[i, 0], a1[i, 1], a_sin, PeMath.delta (az.val - 0.5 * Pi), junk1, junk2);
					    	hznptr[j].coord[front, 0] = junk1.val;
					    	hznptr[j].coord[front, 1] = junk2.val;

						    PeLineType.geodesic_coordinate (a_ar, 0.0, a1[i, 0], a1[i, 1], a_sin, PeMath.delta (az.val + 0.5 * Pi), junk1, junk2);
						    hznptr[j].coord[back, 0] = junk1.val;
						    hznptr[j].coord[back, 1] = junk2.val;

					    	// If an offset point's longitude has the opposite sign to its sector
					    	// azimuth, it is moved a full turn toward that sign. This keeps a
					    	// strip that straddles ±180° as one continuous run of longitudes.
					    	if (PeMacros.PE_SGN (1, central_meridian_sector[j]) != PeMacros.PE_SGN (1, hznptr[j].coord[front, 0]))
						    	hznptr[j].coord[front, 0] += PeMacros.PE_SGN (2.0 * Pi, central_meridian_sector[j]);

						    if (PeMacros.PE_SGN (1, central_meridian_sector[j]) != PeMacros.PE_SGN (1, hznptr[j].coord[back, 0]))
						    	hznptr[j].coord[back, 0] += PeMacros.PE_SGN (2.0 * Pi, central_meridian_sector[j]);

					    	front++;
					    	back--;
						}
		    		}
		    	else {
			    		/* offset the border to both sides towards the pole */
			    		for (i = 1, front = 1, back = size-2; i < end_pts; i++) {
					    	// For border 5 the azimuth at each interior point is taken toward the
					    	// pole. The loop stops one short of end_pts so that index end_pts can
					    	// hold the pole itself.
					    	PeLineType.geodesic_distance (a_ar, 0.0, a1[i,0], a1[i,1], a_lon, a_lat, null, az, null);
					    	PeLineType.geodesic_coordinate (a_ar, 0.0, a1[i, 0], a1[i, 1], a_sin, PeMath.delta (az.val - 0.5 * Pi), junk1, junk2);
				  
		    				hznptr[j].coord[front, 0] = junk1.val;
		    				hznptr[j].coord[front, 1] = junk2.val;

					    	PeLineType.geodesic_coordinate (a_ar, 0.0, a1[i, 0], a1[i, 1], a_sin, PeMath.delta (az.val + 0.5 * Pi), junk1, junk2);
		    				hznptr[j].coord[back, 0] = junk1.val;
		    				hznptr[j].coord[back, 1] = junk2.val;
		    				front++;
		    				back--;
						}
						
		    			// a_lon is 0 here, so the tip is stored as (0, π/2).
		    			hznptr[j].coord[end_pts, 0] = a_lon*PeMacros.PE_SGN(1.0 , central_meridian_sector[j]);
		    			hznptr[j].coord[end_pts, 1] = a_lat;
		    		}
		    	}
		    	else {
					hznptr = null;
					break;
		    	}
	    	}

	    	if (hznptr != null) {
				if (in_north)
					{
		        	hznptr[horz].nump      = last;
		        	hznptr[horz].kind      = (int)PeDefs.PE_HORIZON_POLY;
		        	hznptr[horz].inclusive = (int)PeDefs.PE_HORIZON_EXCLUSIVE;
		        	hznptr[horz].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
		        	// The band has 724 points. The first 721 run near the pole from 360° down to
		        	// −360° in 1° steps. They are followed by (−360°, 90°), (360°, 90°) and (360°,
		        	// 90°−2e-7), which repeats the first point and closes the band between
		        	// latitude π/2−2e-7 and the pole across two full turns.
		        	hznptr[horz].size      = 724;
		        	hznptr[horz].coord     = new double [hznptr[horz].size, 2];
		        	if (hznptr[horz].coord != null) {
						int	hzn = 720;
						int j1;

						/* make a wide circle, to get us off of the "edge of the world" */
						for (j1 = 0; j1 <= hzn; j1++) {
						    hznptr[horz].coord[j1, 0] = (double)(360.0-j1)*d2r;
						    hznptr[horz].coord[j1, 1] = 0.5*Pi - 2.0e-7;
						}
						hznptr[horz].coord[j1 , 0] = -360.0*d2r;
						hznptr[horz].coord[j1 , 1] = 0.5*Pi;
						j1++;
						hznptr[horz].coord[j1 , 0] = 360.0*d2r;
						hznptr[horz].coord[j1 , 1] = 0.5*Pi;
						j1++;
						hznptr[horz].coord[j1 , 0] = 360.0*d2r;
						hznptr[horz].coord[j1 , 1] = 0.5*Pi - 2.0e-7;
		   			 }
		        	else
		           	 	{
		           	 	return null;
				   	 	}
				} /* if north */

				/* small circle around the antipode of the center */
	        	hznptr[circle].nump      = last;
	        	hznptr[circle].kind      = (int)PeDefs.PE_HORIZON_POLY;
	        	hznptr[circle].inclusive = (int)PeDefs.PE_HORIZON_EXCLUSIVE;
	        	hznptr[circle].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
	        	hznptr[circle].size      = 361;
	        	hznptr[circle].coord     = new double [hznptr[circle].size, 2];
	        	if (hznptr[circle].coord != null) {
					int	int_circ = 360;
					int jj;

					for (jj = 0; jj < int_circ; jj++) {
					    // The ring has 360 points at 1° azimuth steps, each a_sin from the
					    // antipode (π, −lat_in). The 361st point repeats the first to close the
					    // ring.
					    PeLineType.geodesic_coordinate (a_ar, 0.0, Pi, -lat_in, a_sin, PeMath.delta ((double)jj * d2r), junk1, junk2);
					    hznptr[circle].coord[jj, 0] = junk1.val;
					    hznptr[circle].coord[jj, 1] = junk2.val;
						}

					hznptr[circle].coord[jj, 0] = hznptr[circle].coord[0, 0];
					hznptr[circle].coord[jj, 1] = hznptr[circle].coord[0, 1] ;
		    	} else {
		       	 	return null;
				}

				/* fix the little circle longitudes if they are < -90 */
				for (i = 0; i < hznptr[circle].size; i++) {
			    	// Ring longitudes below −π/2 get +2π, so a ring around longitude π stays on
			    	// one side instead of splitting between +π and −π.
			    	if (hznptr[circle].coord[i, 0] < -0.5 * Pi)
						hznptr[circle].coord[i, 0] += 2.0*Pi;
				}

				/* rotate the sectors to the original central meridian */
				datum_shift_adjustment = PeMath.delta (central);

				// The sector strips, and border 5 when present, are shifted by the normalized
				// central meridian. Sector 0 lies around longitude π, so after a positive shift it
				// is moved back 2π to stay near −π rather than past +π.
				for (j = 0; j <= last_horizon_idx; j++) {
			    	for (i = 0; i < hznptr[j].size; i++) {
						hznptr[j].coord[i, 0] += datum_shift_adjustment;
						if (j == 0 && datum_shift_adjustment > 0)
						   hznptr[j].coord[i, 0] -= 2.0*Pi;
					}
				}

		        datum_shift_adjustment = PeMath.delta (central);
			    // The ring's shift is made zero or negative. For example, a central meridian of
			    // 30° becomes 30° − 360° = −330°, which moves the ring from about 180° to about
			    // −150°.
			    datum_shift_adjustment = (datum_shift_adjustment>0) ? datum_shift_adjustment - 2.0*Pi : datum_shift_adjustment;
				for (i = 0; i < hznptr[circle].size; i++) {
			    	hznptr[circle].coord [i, 0] += datum_shift_adjustment;
				}
			
				/* if this sector crosses Pi shift it by a full turn */
				for (j = 1; j < 5; j++) {
				    // (size+1)/2−1 equals npts−1 for a strip of size 2·npts, which is the last
				    // forward-side point beside the antipode. The strip's midpoint longitude then
				    // decides whether the whole strip is moved a full turn back toward [−π, π].
				    end_pts   = (hznptr[j].size + 1) / 2 - 1;
				    delta_lon = PeMath.delta (hznptr[j].coord[end_pts, 0] - hznptr[j].coord [0, 0]);

				    datum_shift_adjustment = 0.0;
				    geo_lon = hznptr[j].coord [0, 0] + delta_lon * 0.5;

				    if (PeMacros.PE_ABS (geo_lon) > Pi) {
						if (geo_lon > 0.0)
							datum_shift_adjustment = -2.0 * Pi;
						else if (geo_lon < 0.0)
				            datum_shift_adjustment = 2.0 * Pi;

						for (i = 0; i < hznptr[j].size; i++)
							hznptr[j].coord [i, 0] += datum_shift_adjustment;
					}  

					}/* for(j=1 ...)*/

			    /*
			     * First do the Azimuthal Equidistant sector - special case because it has
			     * two possible replication orientations.
			     */

			    if (PeMacros.PE_ABS (PeMath.delta (central)) < epsln6) {
					// Replication for sector 0 follows the sign of the normalized central
					// meridian. A value within 2e-7 of zero means both sides.
					hznptr[0].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_BOTH;
			    } else if (PeMath.delta (central) > 0.0) {
					hznptr[0].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_RIGHT;
			    } else {
					hznptr[0].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_LEFT;
				}

		     	if (in_north)
				{
				// Border 5 takes its replication from the sign of its first longitude, which is
				// its rotated corner.
				datum_shift_adjustment = hznptr[5].coord[0, 0];
				if (PeMacros.PE_ABS (datum_shift_adjustment) < epsln6)
			    	hznptr[5].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_BOTH;
				else if (datum_shift_adjustment > 0.0)
			    	hznptr[5].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_RIGHT;
				else
			    	hznptr[5].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_LEFT;
				}

				/* the circle replicates toward the side of its first longitude */
			    if (hznptr[circle].coord[0, 0] > 0.0)
					hznptr[circle].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_RIGHT;
			    else if (hznptr [circle].coord[0,0] < 0.0)
					hznptr[circle].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_LEFT;
			    else
					hznptr[circle].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_BOTH;

			    /* Special methods for the other 4 sectors */
			    
			    for (j = 1; j < 5; j++) {
					// (size+1)/2+1 equals npts+1, a point on the backward side of the strip. If
					// its longitude sign differs from the first point's sign, the strip spans both
					// sides and gets BOTH; otherwise the shared sign picks LEFT or RIGHT.
					end_pts = (hznptr[j].size + 1) / 2 + 1;
					delta_lon = PeMacros.PE_SGN (1.0, hznptr[j].coord[end_pts, 0]);
					delta_lat = PeMacros.PE_SGN (1.0, hznptr[j].coord[0, 0]);

					if ((delta_lon * delta_lat) < 0)
						hznptr[j].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_BOTH;
					else if (delta_lon < 0)
						hznptr[j].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_LEFT;
					else
						hznptr[j].replicate = (int)PeDefs.PE_HORIZON_REPLICATE_RIGHT;
				}

			    /* fix latitudes if ellipsoidal */
			    if (! PeMacros.PE_SPHERE (f)) {
					// Every horizon, including the band and the ring, has its latitudes converted
					// from rectifying back to geodetic latitude with the same cn.
					for (j = 0; j < last; j++) {
						for (i = 0; i < hznptr[j].size; i++) {
						    double temp = hznptr[j].coord[i, 1];
						    hznptr[j].coord[i, 1] = PeMath3.mu_to_phi_wconst (f, temp, cn);
						}
					}
				}
			}
		}
	}

	return (hznptr);
}

/*
 * Projected
 */

internal static PeHorizon[] horizonPCS (double[] sph, double[] parm)

{
	const double Pi = Math.PI;
	PeHorizon[] hznptr;
	double lat0;

	lat0 = parm[(int)PeDefs.PE_PARM_PHIC];

	// Both polar aspects return the north-polar outline. That routine sets the origin latitude to
	// +π/2 before projecting.
	if (PeMacros.PE_EQ (PeMacros.PE_ABS (lat0), 0.5 * Pi))
		return (PeHznBerghausStarNP.horizonPCS (sph, parm));

	/*
	 * Other aspects: build the outline of the star in the north polar
	 * aspect and project it.
	 */

	double d2r = 0.017453292519943295;
	double a, f, a_ar;

	double geo_tol;	/* step in degrees */
	double a_sin;
	double[] center_meridian_sector = new double[5];
	double[,] a1;	/* points along the sector border */

	double[] cn = new double[18];		/* rectifying coefficients */

	int j;
	int points, max_points;

	a = sph[0];
	f = sph[1];
	lat0 = parm [(int)PeDefs.PE_PARM_PHIC];

	geo_tol = (PeMacros.PE_ABS(lat0) > 85.0 * d2r) ? 0.025 : 0.1;

	/* the 5 longitudes that define sector */
	center_meridian_sector [0] = d2r*180.0;
	center_meridian_sector [1] = d2r*108.0;
	center_meridian_sector [2] = d2r*36.0;
	center_meridian_sector [3] = d2r*-36.0;
	center_meridian_sector [4] = d2r*-108;

	if (PeMacros.PE_SPHERE (f)) {
		a_ar = a;
	} else {
		a_ar = PeMath.rect_r (a, f);
		PeMath3.mu_rectifying_constants (f, cn, 3);
	}
	a_sin = a_ar * 2.0E-7 * 50.0;

	// max_points is 901 for a 0.1° step and 3601 for 0.025°.
	max_points = (int)(90.0/geo_tol + 0.5)+1;

	a1 = new double[max_points,2];
	PeDouble junk1 = new PeDouble(), junk2 = new PeDouble();
	if (a1 == null)
		return null;

	// The prototype cut is the meridian at longitude 0 from the south pole to the equator,
	// densified to max_points points.
	PeLineType.geodesic_densify_segment (a_ar, 0.0, 0.0, -0.5 * Pi, 0.0, 0.0, a1, 0.0, max_points);

	double[,] a2 = new double[max_points,2];
	if (a2 == null)
		return null;

	for (j = 0; j < max_points; j++) {
		// Each point is moved a_sin due east (azimuth π/2), so a2 holds the east edge of a thin
		// cut. Its longitude is the small offset added to or subtracted from each sector meridian
		// below; only entries 1 to max_points−2 are read there.
		PeLineType.geodesic_coordinate (a_ar, 0.0, a1[j, 0], a1[j, 1], a_sin, 0.5 * Pi, junk1, junk2);
		a2[j, 0] = junk1.val;
		a2[j, 1] = junk2.val;
	}
	
	if (!PeMacros.PE_SPHERE (f)) {
		/* Convert from rectifying latitude to geographic latitude */
		for (j = 0; j < max_points; j++) {
			a2[j, 1] = PeMath3.mu_to_phi_wconst (f, a2[j, 1], cn);
		}
	}

	a2[0, 0] = center_meridian_sector 	[2]; /* the very first one */;
	a2[0, 1] = (-0.5) * Pi;
	a2[max_points - 1, 0] = 0.0;
	a2[max_points - 1, 1] = 0.0;

	// Each of the 5 sectors writes 2·(max_points−1) points, and one closing point follows. For
	// max_points 901 that is 10·900+1 = 9001.
	int hznsize = (10) * (max_points - 1) + 1;

	/* build the horizon - should be a concave polygon */
	hznptr = new PeHorizon[1];
	if (hznptr != null) {
		hznptr[0] = new PeHorizon();
		hznptr[0].nump        = 1;
		hznptr[0].kind        = (int)PeDefs.PE_HORIZON_POLY;
		hznptr[0].inclusive   = (int)PeDefs.PE_HORIZON_INCLUSIVE;
		hznptr[0].replicate   = (int)PeDefs.PE_HORIZON_REPLICATE_NONE;
		hznptr[0].size        = hznsize;
		hznptr[0].coord = new double [hznptr[0].size, 2];
		if (hznptr[0].coord != null) {
			int k, i;

			// For each sector meridian, the path starts at the south pole at the longitude 36°
			// east of that meridian. It climbs the east side of the cut to (meridian, 0) and
			// descends the west side. The next sector's pole point lies between this cut and the
			// next one.
			for (i = points = 0; i < 5; i++) {
				hznptr[0].coord [points, 0] = PeMath.delta (center_meridian_sector [i] + 36.0 * d2r);
				hznptr[0].coord [points, 1] = (-0.5) * Pi;
				points++;
				for (k = 1; k < max_points - 1; k++) {
					hznptr[0].coord [points, 0] = center_meridian_sector[i] + a2[k, 0];
					hznptr[0].coord [points, 1] = a2[k, 1];
					points++;
				}
				hznptr[0].coord [points, 0] = center_meridian_sector[i];
				hznptr[0].coord [points, 1] = 0.0;
				points++;
				for (k = max_points-2; k > 0; k--) {
					hznptr[0].coord [points, 0] = center_meridian_sector[i] - a2[k, 0];
					hznptr[0].coord [points, 1] = a2[k, 1];
					points++;
				}
			}

			hznptr[0].coord [points, 0] = hznptr[0].coord [0, 0];
			hznptr[0].coord [points, 1] = hznptr[0].coord [0, 1];
			points++;
		} else {
			hznptr = null;
			}
		} /* hzn not null */

	if (hznptr != null) {
		/* project the outline in the north polar aspect */
		parm[(int)PeDefs.PE_PARM_LAMC] = 0.0;
		parm [(int)PeDefs.PE_PARM_PHIC] = 0.5 * Pi ;
		points = PePrjBerghausStar.forward (sph, parm, hznptr[0].size, hznptr[0].coord, null, null);
	}

	return (hznptr);
}

/// <summary>
/// Fills the five parameter slots this projection uses with their stock definitions and returns
/// that count.
/// </summary>
internal static int defaults (PeParameter[] parms)
{
	parms [(int)PeDefs.PE_PARM_X0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_FALSE_EASTING);
	parms [(int)PeDefs.PE_PARM_Y0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_FALSE_NORTHING);
	parms [(int)PeDefs.PE_PARM_LAMC] = PeParmList.getParameter (PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
	parms [(int)PeDefs.PE_PARM_PHIC] = PeParmList.getParameter (PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN);
	parms [(int)PeDefs.PE_PARM_AUXS] = PeParmList.getParameter (PeParameterDefs.PE_PAR_AUXILIARY_SPHERE_TYPE);
	return (5);
}

internal static int pcsinfo (PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
{
	double lat0 = parm[(int)PeDefs.PE_PARM_PHIC];
	// A positive origin latitude puts the north pole on the edge, a negative one puts it outside
	// and zero puts it inside. The north pole is a point when lat0 is at least 0 and a line
	// otherwise. The south pole is inside only at π/2 within PE_EQ, and on the edge in every other
	// case.
	pcsinfo.north_pole_location = (lat0 > 0.0) ? (int)PePCSInfo.POLE_LOCATION.EDGE_PCS : ((lat0 < 0.0) ? (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS : (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS);
	pcsinfo.north_pole_geometry = (lat0 >= 0.0 ? (int)PePCSInfo.POLE_GEOMETRY.POINT : (int)PePCSInfo.POLE_GEOMETRY.LINE);
	pcsinfo.south_pole_location = (PeMacros.PE_EQ (lat0, 0.5 * Math.PI)) ? (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS : (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
	pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
	pcsinfo.is_horizon_edge_duplicated = true;
	pcsinfo.is_entire_world = true;
	pcsinfo.is_central_meridian_vertical = true;
	// The central meridian is divided by ang, the angular unit passed in.
	pcsinfo.central_meridian = parm[(int)PeDefs.PE_PARM_LAMC] / ang;
	return (0);
}

/*--------------------------------------------------*/
/* Berghaus Star horizon structure */
internal static PeHorzListEntry vector = new PeHorzListEntry (PeProjectionDefs.PE_PRJ_BERGHAUS_STAR, new PeHorizonFunction (horizonGCS), new PeHorizonFunction (horizonPCS), null, null, new PePCSDefaultsFunction (defaults), new PePCSInfoFunction (pcsinfo));


} /* PeHznBerghausStar */

} // namespace ESRI.ArcGIS.PE
