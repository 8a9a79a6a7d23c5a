/*
 * Supplies the horizon, default-parameter and projection-info routines registered in one
 * PeHorzListEntry for Gauss-Kruger. horizonGCS outlines the valid region in geographic
 * coordinates. On a sphere it samples two geodesic curves at 0.25° steps and joins them into a
 * closed ring; on an ellipsoid it returns a two-corner box 45° either side of the central
 * longitude. horizonPCS builds a geographic ring and passes it to PePrjGaussKruger.forward. That
 * ring is either the reversed sphere outline or a fixed stepped outline mirrored into four
 * quadrants. parm[2] is read as the central longitude throughout, and horizonPCS zeroes it in the
 * ellipsoid branch, changing the caller's array.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PeHznGaussKruger
	{

		/// <summary>
		/// Holds the number, the geographic and projected horizon routines, two unset slots, and
		/// the defaults and pcsinfo routines in that order.
		/// </summary>
		static internal PeHorzListEntry vector = new PeHorzListEntry(
			43005,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo)
			);

		static internal PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			PeHorizon[] horiz_arr = null;
			double r = sph[0];
			double e2 = sph[1];
			double c = parm[2];
            double twopi = 2.0 * Math.PI;
            double unit = Math.PI / 180.0;
            c = PeMath.delta(c);

			// PE_SPHERE on sph[1] decides between the sampled geodesic ring and the plain
			// two-corner box.
			if (PeMacros.PE_SPHERE(e2)) 
			{
				double lon, lat;
				PeDouble x = new PeDouble();
                PeDouble y = new PeDouble();
		
				double[,] coord1 = new double[1440,2];
				double[,] coord2 = new double[1440,2];
                double y1, y2;
                double lat1, lat2, lat3, lat4, lat5, lat6, dlat;
                int replicate;

                PeHorizon[] tmphorz = new PeHorizon[1];
		
				// replicate is 1 for c ≥ 0 and 2 for c < 0 while |c| stays under 90° less one
				// degree, otherwise 3. For example, c = 0.5 rad gives 1, and c = −1.6 rad, past
				// −89°, gives 3.
				if (PeMacros.PE_ABS(c) < (Math.PI / 2.0 - unit))
				{
					if (c >= 0.0) 
					{
						replicate = 1; 
					}
					else
					{
						replicate = 2; 
					}
				}
				else
				{
					replicate = 3; 
				}

                // The sign of c picks on which side the curve starts and the bridge x values sit.
                // For c = 0: y1 ≈ −4.695, lat1 ≈ −1.588, lat3 = −1.5π ≈ −4.712 and lat5 = −0.5π ≈
                // −1.571. lat2 and y2 are +2e-7 and −2e-7, just either side of y = 0.
                if (c >= 0.0)
                {
                    y1 = c - 1.5 * Math.PI + unit;
                    y2 = -2.0e-7;

                    lat1 = c - 0.5 * Math.PI - unit;
                    lat2 = 2.0e-7;

                    lat3 = c - 1.5 * Math.PI;
                    lat4 = 0.0;

                    lat5 = c - 0.5 * Math.PI;
                    lat6 = 0.0;
                }
                else
                {
			        y1 = c + 0.5 * Math.PI + unit;
                    y2 = -2.0e-7;

                    lat1 = c + 1.5 * Math.PI - unit;
                    lat2 = 2.0e-7;
                    
                    lat3 = c + 0.5 * Math.PI;
                    lat4 = 0.0;

                    lat5 = c + 1.5 * Math.PI;
                    lat6 = 0.0;
                }

				lon = r * unit;

                int nidx = 0, sidx = 0;
                // 1440 samples at 0.25° each cover a full 360°, matching the 1440 rows of coord1
                // and coord2, so nidx cannot run past them.
                int size = 1440;
                dlat = 0.25;

                for (sidx = 0; sidx < size; sidx++)
                {
                    // lat runs from π/2 to just under π/2 + 2π. geodesic_coordinate fills x and y
                    // for this sample, starting from (lat3, lat4).
                    lat = sidx * dlat * unit + 0.5 * Math.PI;
                    PeLineType.geodesic_coordinate(r, e2, lat3, lat4, lon, lat, x, y);
					
                    // x is shifted by a whole turn when it lands more than π/2 from lat3, which
                    // keeps the curve's x values continuous. With lat3 ≈ −4.712, an x of 1.5
                    // becomes 1.5 − 2π ≈ −4.78.
                    if (PeMacros.PE_ABS(lat3 - x.val) > 0.5 * Math.PI)
                    {
                        if (lat3 > x.val)
                            x.val = x.val + twopi;
                        else
                            x.val = x.val - twopi;
                    }

                    // Between π/2 and π, and past 2π, samples with |y| under 2e-7 are dropped,
                    // leaving y = 0 there to the bridge points added later. All other samples are
                    // kept.
                    if ((lat > 0.0 && lat< Math.PI) || lat > twopi)
                    {
                        if (PeMacros.PE_ABS(y.val) >= lat2)
                        {
                            coord1[nidx, 0] = x.val;
                            coord1[nidx, 1] = y.val;
						    nidx++;
                        }
                    }
                    else
                    {
                        coord1[nidx, 0] = x.val;
                        coord1[nidx, 1] = y.val;
					    nidx++;
                    }
                }

                int n1 = nidx;
                nidx = 0;

                // The second curve starts from (lat5, lat6) with lat from −π/2. Here the |y|
                // filter applies when lat < 0 or lat > π.
                for (sidx = 0; sidx < size; sidx++)
                {
                    lat = sidx * dlat * unit - 0.5 * Math.PI;
                    PeLineType.geodesic_coordinate(r, e2, lat5, lat6, lon, lat, x, y);
					
                    if (PeMacros.PE_ABS(lat5 - x.val) > 0.5 * Math.PI)
                    {
                        if (lat5 > x.val)
                            x.val = x.val + twopi;
                        else
                            x.val = x.val - twopi;
                    }

                    if (lat< 0.0 || lat > Math.PI)
                    {
                        if( PeMacros.PE_ABS(y.val) >= lat2 )
                        {
                            coord2[nidx, 0] = x.val;
                            coord2[nidx, 1] = y.val;
						    nidx++;
                        }
                    }
                    else
                    {
                        coord2[nidx, 0] = x.val;
                        coord2[nidx, 1] = y.val;
					    nidx++;
                    }
                }

                int n2 = nidx;   
                    
                // The ring holds both curves, four bridge points and a repeat of the first sample
                // to close it; with n1 = n2 = 1440 that is 2885 rows.
                nidx = n1 + 4 + n2 + 1;
                size = nidx;

                horiz_arr = tmphorz;

                horiz_arr[0] = new PeHorizon();

			    nidx = 0;
			    if (horiz_arr[0] != null)
			    {
				    horiz_arr[0].nump = 1;
				    horiz_arr[0].kind = 1;
				    horiz_arr[0].inclusive = 0;
				    horiz_arr[0].replicate = replicate;
				    horiz_arr[0].size = size;
				    horiz_arr[0].coord = new double[horiz_arr[0].size, 2];

				    if (horiz_arr[0].coord != null)
				    {
		                sidx = 0;
                        nidx = 0;
      
                        // Ring order: first curve, a bridge at y = +2e-7 from y1 to lat1, the
                        // second curve, a bridge back at y = −2e-7 from lat1 to y1, then the first
                        // sample again so the last point equals the first.
                        for (nidx = 0; nidx < n1; nidx++)
                        {
                            horiz_arr[0].coord[sidx, 0] = coord1[nidx, 0];
                            horiz_arr[0].coord[sidx, 1] = coord1[nidx, 1];
                            sidx++;
                        }

                        horiz_arr[0].coord[sidx, 0] = y1;
                        horiz_arr[0].coord[sidx, 1] = lat2;
                        sidx++;
                        horiz_arr[0].coord[sidx, 0] = lat1;
                        horiz_arr[0].coord[sidx, 1] = lat2;
                        sidx++;

                        for (nidx = 0; nidx < n2; nidx++)
                        {
                            horiz_arr[0].coord[sidx, 0] = coord2[nidx, 0];
                            horiz_arr[0].coord[sidx, 1] = coord2[nidx, 1];
                            sidx++;
                        }

                        horiz_arr[0].coord[sidx, 0] = lat1;
                        horiz_arr[0].coord[sidx, 1] = y2;
                        sidx++;
                        horiz_arr[0].coord[sidx, 0] = y1;
                        horiz_arr[0].coord[sidx, 1] = y2;
                        sidx++;
                        horiz_arr[0].coord[sidx, 0] = coord1[0, 0];
                        horiz_arr[0].coord[sidx, 1] = coord1[0, 1];
                    }
                    else
                    {
                        horiz_arr = null;
                    }
                }
			}
			else
			{
		        // On an ellipsoid the outline is two corners spanning 45° each side of c, pole to
		        // pole; for c = 0 these are (−π/4, −π/2) and (π/4, π/2).
		        double xscale = Math.PI / 4.0;
				double x1 = c - xscale;
                double x2 = c + xscale;
                double y1 = -0.5 * Math.PI;
                double y2 = 0.5 * Math.PI;
                int replicate;

                // replicate is 3 when |c| ≤ π/4, 2 when c > π/4 and 1 when c < −π/4; c = 1.0 gives
                // 2.
                if (PeMacros.PE_ABS(c) <= xscale)
                {
                    replicate = 3; 
                }
                else if (c > xscale)
                {
                    replicate = 2; 
                }
                else
                {
                    replicate = 1; 
                }


                horiz_arr = new PeHorizon[1];
			    horiz_arr[0] = new PeHorizon();
			    if (horiz_arr[0] != null)
			    {
				    horiz_arr[0].nump = 1;
				    horiz_arr[0].kind = 0;
				    horiz_arr[0].inclusive = 1;
				    horiz_arr[0].replicate = replicate;
				    horiz_arr[0].size = 2;
				    horiz_arr[0].coord = new double[horiz_arr[0].size, 2];

				    if (horiz_arr[0].coord != null)
				    {
					    horiz_arr[0].coord[0, 0] = x1;
					    horiz_arr[0].coord[0, 1] = y1;
					    horiz_arr[0].coord[1, 0] = x2;
					    horiz_arr[0].coord[1, 1] = y2;
				    }
				    else
				    {
					    horiz_arr = null;
				    }
			    }
			}


			return horiz_arr;
		}


		/// <summary>
		/// Builds a closed geographic ring, then hands it with its size to
		/// PePrjGaussKruger.forward; when no ring is built, forward is skipped and null is
		/// returned.
		/// </summary>
		static internal PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
		    int stat;
		    PeHorizon[] horiz_arr = null;
		    PeHorizon[] horiz_arr2 = null;
		    double e2 = sph[1];

            if (PeMacros.PE_SPHERE(e2)) 
            {
                // The sphere ring comes from horizonGCS and is copied last point first, with
                // replicate 0 and inclusive 1 set on the copy.
                horiz_arr2 = horizonGCS(sph, parm);

                if (horiz_arr2 != null ) 
                {
                    int size = horiz_arr2[0].size, num, numm1;
                    horiz_arr = new PeHorizon[1];

						if (horiz_arr != null) 
						{
							horiz_arr[0] = new PeHorizon();
							horiz_arr[0].nump = 1;
							horiz_arr[0].kind = 1;
							horiz_arr[0].inclusive = 1;
							horiz_arr[0].replicate = 0;
							horiz_arr[0].size = size;
							horiz_arr[0].coord = new double[horiz_arr[0].size, 2];
						
							if (horiz_arr[0].coord != null) 
							{
								num = 0;
								numm1 = (size-1);
								while( num< size) {

									horiz_arr[0].coord[num,0] = horiz_arr2[0].coord[numm1,0];
									horiz_arr[0].coord[num,1] = horiz_arr2[0].coord[numm1,1];
									num++; numm1--;
								}
							}
							else
							{
								horiz_arr = null;
							}

						}

                }
            }
            else
            {
			    // The ellipsoid outline is a stepped line sampled every 0.25° and then mirrored
			    // into the other three quadrants. In degrees it runs from the pole down the 30°
			    // meridian to 80°, east to 35°, down to 70°, east to 45°, and down to the equator.
			    double dlon = 0.25;
			    double d = dlon * Math.PI /180.0;
				double lon1 = 30.0;
				double lon2 = 35.0;
				double lon3 = 45.0;
				double lat1 = 90.0;
				double lat2 = 80.0;
				double lat3 = 70.0;
				double lon, lat;
				int size, sidx = 0, nump, pidx;
		
				// (10 + 5 + 10 + 10 + 70) / 0.25 = 420 samples per quarter, times 4 is 1680, plus
				// 1 is 1681. The loops below fill exactly 420 + 1 + 419 + 421 + 420 rows.
				size = ((int) (((lat1-lat2)+(lon2-lon1)+(lat2-lat3)+(lon3-lon2)+lat3)/dlon + 0.5)*4)+1;
	
				horiz_arr = new PeHorizon[1];
				if (horiz_arr != null)
				{
					horiz_arr[0] = new PeHorizon();
					horiz_arr[0].nump = 1;
					horiz_arr[0].kind = 1;
					horiz_arr[0].inclusive = 1;
					horiz_arr[0].replicate = 0;
					horiz_arr[0].size = size;
					horiz_arr[0].coord = new double[horiz_arr[0].size, 2];
		
					if (horiz_arr[0].coord != null) 
					{
						lon = lon1 * Math.PI /180.0;
						lat = lat1 * Math.PI /180.0;
						nump = (int) ((lat1 - lat2)/dlon + 0.5);
						for (pidx = 0; pidx < nump; pidx++) {
							horiz_arr[0].coord[sidx, 0] = lon;
							horiz_arr[0].coord[sidx, 1] = (lat - (pidx *d));
							sidx++;
						}

						// The first point moves onto longitude 0 at the pole; the last loop
						// negates it back to (0, π/2), so the ring ends where it starts.
						horiz_arr[0].coord[0, 0] = 0.0;

						lon = lon1 * Math.PI /180.0;
						lat = lat2 * Math.PI /180.0;
						nump = (int) ((lon2 - lon1)/dlon + 0.5);
						for (pidx = 0; pidx < nump; pidx++) {
							horiz_arr[0].coord[sidx, 0] = (lon + (pidx *d));
							horiz_arr[0].coord[sidx, 1] = lat;
							sidx++;
						}
	
						lon = lon2 * Math.PI /180.0;
						lat = lat2 * Math.PI /180.0;
						nump = (int) ((lat2 - lat3)/dlon + 0.5);
						for (pidx = 0; pidx < nump; pidx++) {
							horiz_arr[0].coord[sidx, 0] = lon;
							horiz_arr[0].coord[sidx, 1] = (lat - (pidx *d));
							sidx++;
						}

						lon = lon2 * Math.PI /180.0;
						lat = lat3 * Math.PI /180.0;
						nump = (int) ((lon3 - lon2)/dlon + 0.5);
						for (pidx = 0; pidx < nump; pidx++) {
							horiz_arr[0].coord[sidx, 0] = (lon + (pidx *d));
							horiz_arr[0].coord[sidx, 1] = lat;
							sidx++;
						}
	
						lon = lon3 * Math.PI /180.0;
						lat = lat3 * Math.PI /180.0;
						// This leg has 70 / 0.25 = 280 samples ending one step above the equator.
						// The lat 0 point is added separately, and idx_lat3 (420) records its
						// index.
						nump = (int) ((lat3)/dlon + 0.5);
						for (pidx = 0; pidx < nump; pidx++) {
							horiz_arr[0].coord[sidx, 0] = lon;
							horiz_arr[0].coord[sidx, 1] = (lat - (pidx *d));
							sidx++;
						}
						int idx_lat3 = sidx;
						horiz_arr[0].coord[sidx, 0] = lon; 	horiz_arr[0].coord[sidx, 1] = 0.0;
						sidx++;
						
		
						// Eastern side, southern half: samples 419 down to 1 with latitude
						// negated, from near the equator toward the south pole.
						nump = idx_lat3-1;
						for (pidx = nump; pidx > 0 ; pidx--) {
							horiz_arr[0].coord[sidx, 0] = horiz_arr[0].coord[pidx, 0];
							horiz_arr[0].coord[sidx, 1] = horiz_arr[0].coord[pidx, 1] * -1.0;
							sidx++;
						}
	
						// Western side, southern half: samples 0 to 420 with both values negated,
						// from the south pole up to the equator at −45°.
						nump = idx_lat3;
						for (pidx = 0; pidx <= nump ; pidx++) {
							horiz_arr[0].coord[sidx, 0] = horiz_arr[0].coord[pidx, 0] * -1.0;
							horiz_arr[0].coord[sidx, 1] = horiz_arr[0].coord[pidx, 1] * -1.0;
							sidx++;
						}
	
						// Western side, northern half: samples 419 down to 0 with longitude
						// negated, back up to (0, π/2).
						nump = idx_lat3-1;
						for (pidx = nump; pidx >= 0 ; pidx--) {
							horiz_arr[0].coord[sidx, 0] = horiz_arr[0].coord[pidx, 0] * -1.0;
							horiz_arr[0].coord[sidx, 1] = horiz_arr[0].coord[pidx, 1] ;
							sidx++;
						}

						// The ring is built around longitude 0, so parm[2] is zeroed before the
						// forward call; this alters the caller's array.
						parm[2] = 0.0;
					}
					else
					{
						horiz_arr = null;
					}
				}
            }
				
			    if (horiz_arr != null)
			    {
				    stat = PePrjGaussKruger.forward(sph, parm, horiz_arr[0].size, 
					    horiz_arr[0].coord, null, null);
			    }
				return horiz_arr;
		}

		/// <summary>
		/// Fills slots 0, 1, 2, 5 and 6 from the parameter list and returns 5, the count filled;
		/// other slots are left as they were.
		/// </summary>
		static internal int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter( 100001 );
			parms[1] =  PeParmList.getParameter( 100002 );
			parms[2] =  PeParmList.getParameter( 100010 );
			parms[6] =  PeParmList.getParameter( 100021 );
			parms[5] =  PeParmList.getParameter( 100003 );
			return 5;
		}

		/// <summary>
		/// A sphere is marked as covering the whole world with a convex-hull horizon and pole
		/// location 2. An ellipsoid gets pole location 1, is not the whole world and needs
		/// densification. Both get pole geometry 1 and a vertical central meridian.
		/// </summary>
		static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
		    double e2 = sph[1];

    		if (PeMacros.PE_SPHERE(e2)) {
			    pcsinfo.north_pole_location = 2;
			    pcsinfo.south_pole_location = 2;
			    pcsinfo.is_entire_world = true;
			    pcsinfo.is_horizon_convex_hull = true;
    		}
	    	else {

		    	pcsinfo.north_pole_location = 1;
    			pcsinfo.south_pole_location = 1;
    			pcsinfo.is_entire_world = false;
    			pcsinfo.is_densification_needed = true;
	    	}
	    	pcsinfo.north_pole_geometry = 1;
    		pcsinfo.south_pole_geometry = 1;
            pcsinfo.is_central_meridian_vertical = true;
    		// For example, parm[2] = π/2 with ang = π/180 gives 90.
    		pcsinfo.central_meridian = (parm[2] / ang);

			return 0;
		}
	}
}
