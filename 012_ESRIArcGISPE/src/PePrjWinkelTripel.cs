/*
 * Converts to and from the Winkel Tripel plane, whose x and y are the means of an Aitoff-style
 * term and an equirectangular term scaled by cos(standard_parallel). forward is closed form.
 * inverse places the point's absolute x and y in an 11 by 11 grid of forward-projected nodes,
 * interpolates inside the containing triangle for a first guess, and refines it with Newton
 * iterations. The grid comes from constants (in iconst after two size entries, with mtf and tov in
 * dconst) or is rebuilt per call in the same layout. Points that fail become NaN and are not
 * counted.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PePrjWinkelTripel
	{
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double radius = sph[0], longitude, latitude;
			double central_meridian = parm[2];
			double standard_parallel = parm[3];
			double faw; /* forward azimuth parallel */
			double mtf;/* meridian true scale factor */
			double width, height, azimuth, phi_a, theta_a, cosphi_a;
			int i;
			int count = 0;
			
			// dconst[0] from constants holds the same cos(standard_parallel) computed in the other
			// branch, so both paths give the same mtf.
			if (null != dconst)
			{
				mtf = dconst[0];
			}
			else
			{
				mtf = Math.Cos(standard_parallel);
			}
			for (i=0; i<n_in; i++)
			{
				longitude = PeMath.delta(coord[i,0]-central_meridian);
				latitude = coord[i,1];
				
				width = longitude/2.0;
				faw = Math.Cos(latitude)*Math.Cos(width);
				azimuth = Math.Acos(faw);
				// The Aitoff factor α/sin α tends to 1 as α approaches 0. Fixing it at 1 avoids
				// 0/0 at the centre, for example at lat = 0, lon = 0.
				if (PeMacros.PE_ZERO(azimuth))
				{
					faw = 1.0;
				}
				else
				{
					faw = azimuth/Math.Sin(azimuth);
				}
				
				/* Aitoff-type projections must use semi-major axes
				* for calculations. */
				phi_a = radius*faw;
				theta_a = 2.0 * phi_a * Math.Cos(latitude)*Math.Sin(width);
				
				/* Compute meridian distance */
				cosphi_a = phi_a * Math.Sin(latitude);
				
				/* Correct width for meridian scale factor */
				width = radius*longitude*mtf;
				height = radius*latitude;
				
				/* Now average out the Xb and Xa values */
                width = (theta_a + width) / 2.0;
                // With tov = radius/2 as in inverse, x/tov = 2·faw·cos(lat)·sin(lon/2) + mtf·lon
                // and y/tov = faw·sin(lat) + lat; inverse's Newton steps solve exactly these two
                // equations.
                height = (cosphi_a + height) / 2.0;
				coord[i,0] = width;
				coord[i,1] = height;
				
				count++;
			}
			return (count);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double radius = sph[0];
			double central_meridian = parm[2];
			double standard_parallel = parm[3];
			
			double a, sin_w, cos_w, faw, cos_lat = 0.0;
			double longitude, latitude, mtf, tov;
			double x, y, tlon, tlat;
			double new_lat = 0.0, new_lon = 0.0, dist = 0.0;
			double target, value, coef = 0.0, amp, freq, freq0, resid, deriv, dvalue;
			double dx0, dy0, dx1, dy1, dx2, dy2, w0, w1, w2, w_sum;
			bool found, scaled, neg_x, neg_y;
			bool converged = false;
			
			int[] data_offset = null;
			int data_size;
			
			double d2r = Math.PI/180.0;
			int n_width = 11;
			int n_height = 11;
			double step_lat = 10.0*d2r;
			double step_lon = 20.0*d2r;
			double tol = 1e-16;
			int max_iter = 100;
				
			double lat = 0, lon = 0;
			int step, ok, i, j, k, n_prime, iter, n;
			int h2_size, row, col, row_start, last_col, last_row, cell;
			int jc, ic, x_min, x_max, y_min, y_max;
			double [,] lat_lon = new double[n_width*n_height,2];
			int[] height = new int[2*n_width*n_height];
			double[] x_vector = new double[4];
			double[] y_vector = new double[4];
			double[] lat_vector = new double[6];
			
			// The stored table is used only when both arrays are non-empty. Then data_size = 2
			// skips the two size entries at the head of iconst; the locally built table starts at
			// offset 0 instead.
			if ((null != iconst) && (null != dconst) && (0 < iconst.Length) && (0 < dconst.Length))
			{
				/* use computed table */
				mtf = dconst[0];
				tov = dconst[1];
				data_size = 2;
				data_offset = iconst;
			}
			else
			{
				/* Generate the interpolation lookup table */
				mtf = Math.Cos(standard_parallel);
				
				latitude = 0.0;
				for (j=0; j<n_height; j++)
				{
					h2_size = j*n_width;
					
					longitude = 0.0;
					for (i=0; i<n_width; i++)
					{
						n_prime = h2_size+i;
						// Nodes hold absolute longitudes, so forward, which subtracts the central
						// meridian, sees offsets of 0, 20°, 40°… from it along each row.
						lat_lon[n_prime,0] = PeMath.delta(longitude+central_meridian);
						lat_lon[n_prime,1] = latitude;
						longitude += step_lon;
					}
					latitude += step_lat;
				}
				
				/* determine how many points to create */
				step = n_width*n_height;
				
				/* forward project lat/lon to x/y */
				PePrjWinkelTripel.forward(sph, parm, step, lat_lon, null, null);
				
				/* generate u grid */
				tov = radius/2.0;
				j = 0;
				for (i=0; i<step; i++)
				{
					// Each node's absolute x and y are stored as integers in units of tov/100000,
					// rounded; a node at x = radius becomes 200000. Pairs are interleaved row by
					// row, with x at even and y at odd offsets.
					height[j++] = (int) (PeMacros.PE_ABS(lat_lon[i,0])/tov*100000+0.5);
					height[j++] = (int) (PeMacros.PE_ABS(lat_lon[i,1])/tov*100000+0.5);
				}
				
				/* Adjust the last row and the last column of the grid */
				h2_size = 2*n_width;
				last_col = n_width - 1;
				last_row = n_height - 1;
				j = (n_height - 1)*n_width;
				data_offset = height;
				data_size = 0;
				// The top row's projected values are replaced: x is copied from the node below,
				// and y is set one unit above that node's y.
				for (i=0; i<last_col; i++)
				{
					n_prime = 2*(j+i);
					k = data_size + n_prime+1;
					data_offset[k] = data_offset[k - h2_size] + 1;
					k = data_size + n_prime;
					data_offset[k] = data_offset[k - h2_size];
				}
				n_prime = 2*(j+last_col);
				k = data_size + n_prime+1;
				// The top-right node's y is copied from its left neighbour, which was already
				// adjusted in the loop above.
				data_offset[k] = data_offset[k - 2];
				// In the rightmost column, x becomes the left neighbour's x plus one 36th of it by
				// integer division (36000 becomes 37000), and y is copied from that neighbour.
				for (i=0; i<last_row; i++)
				{
					n_prime = 2*(i*n_width+last_col);
					k = data_size + n_prime;
					cell = data_offset[k - 2];
					data_offset[k] = cell + cell/36;
					k = data_size + n_prime+1;
					data_offset[k] = data_offset[k - 2];
				}
				n_prime = 2*(last_row*n_width+last_col);
				k = data_size + n_prime;
				// The top-right x is taken from the adjusted node directly below it, which
				// completes the border.
				data_offset[k] = data_offset[k - h2_size];
			}
			
			last_col = n_width - 1;
			last_row = n_height - 1;
			i = 0;
			for (j=0; j<n_in; j++)
			{
				x = coord[j,0];
				y = coord[j,1];
				
				// The input is scaled like the grid, and only absolute values are used, so one
				// quadrant of nodes serves all four; signs are restored after solving.
				tlon = PeMacros.PE_ABS(x)/tov*100000;
				tlat = PeMacros.PE_ABS(y)/tov*100000;
				
				jc = (int) (tlon+0.5);
				ic = (int) (tlat+0.5);
				
				/* Find the containing triangle, there
				are two possibilities for each bounding box.
				Once one has been found break out
				*/
				found = false;
				for (row=0; row<last_row; row++)
				{
					row_start = row*n_width;
					for (col=0; col<last_col; col++)
					{
						// k is the lower-left node's x. k+1 is its y, k+2 the lower-right x,
						// k+2·n_width the upper-left x, and k+1+2+2·n_width the upper-right y;
						// these four bound the cell's box.
						k = data_size + 2*(row_start+col);
						y_min = data_offset[k+1];
						x_max = data_offset[k+2];
						y_max = data_offset[k+1+2+2*n_width];
						x_min = data_offset[k+2*n_width];
						
						if ((x_min <= jc)&&(jc <= x_max)
							&&(y_min <= ic)&&(ic <= y_max))
						{
							// The cell's four corners are stored counter-clockwise from
							// lower-left, and the cell is split along the lower-left to
							// upper-right diagonal into two triangles.
							x_vector[0] = data_offset[k];
							y_vector[0] = y_min;
							x_vector[1] = x_max;
							y_vector[1] = data_offset[k+1+2];
							x_vector[2] = data_offset[k+2+2*n_width];
							y_vector[2] = y_max;
							x_vector[3] = x_min;
							y_vector[3] = data_offset[k+1+2*n_width];
							
							/* lower right triangle */
							found = PeMath.intriangle(x_vector[0], y_vector[0], x_vector[1], y_vector[1],
								x_vector[2], y_vector[2], tlon, tlat);
							
							if (found)
							{
								// lat_vector holds the matching node longitude, latitude pairs in
								// radians (col·20°, row·10°) for the three triangle vertices.
								lat_vector[0] = col*step_lon;
								lat_vector[1] = row*step_lat;
								lat_vector[2] = (col+1)*step_lon;
								lat_vector[3] = row*step_lat;
								lat_vector[4] = (col+1)*step_lon;
								lat_vector[5] = (row+1)*step_lat;
								break;
							}
							/* Not inside, test the upper left triangle */
							found = PeMath.intriangle(x_vector[0], y_vector[0], x_vector[2], y_vector[2],
								x_vector[3], y_vector[3], tlon, tlat);
							
							if (found)
							{
								lat_vector[0] = col*step_lon;
								lat_vector[1] = row*step_lat;
								lat_vector[2] = (col+1)*step_lon;
								lat_vector[3] = (row+1)*step_lat;
								lat_vector[4] = col*step_lon;
								lat_vector[5] = (row+1)*step_lat;
								// On an upper-left hit, the vertices are shifted so slots 0 to 2
								// hold lower-left, upper-right and upper-left, matching
								// lat_vector.
								x_vector[1] = x_vector[2];
								y_vector[1] = y_vector[2];
								x_vector[2] = x_vector[3];
								y_vector[2] = y_vector[3];
								break;
							}
						}
					}
					if (found)
						break;
				}
				
				if (found)
				{
					ok = 0;
					dx0 = x_vector[0]-tlon;
					dy0 = y_vector[0]-tlat;
					dx1 = x_vector[1]-tlon;
					dy1 = y_vector[1]-tlat;
					dx2 = x_vector[2]-tlon;
					dy2 = y_vector[2]-tlat;
					
					// w0 to w2 are twice the signed areas of the sub-triangles opposite each
					// vertex, so dividing by their sum gives barycentric weights. A zero sum means
					// a degenerate triangle, and the point fails.
					w0 = dx1*dy2-dx2*dy1;
					w1 = dx2*dy0-dx0*dy2;
					w2 = dx0*dy1-dx1*dy0;
					
					w_sum = w0+w1+w2;
					if (PeMacros.PE_ZERO(w_sum))
					{
						ok = -1;
					}
					else
					{
						lon = (lat_vector[0]*w0+lat_vector[2]*w1+lat_vector[4]*w2)/w_sum;
						if (PeMacros.PE_ABS(lon)>1e10)
							ok = -1;
						lat = (lat_vector[1]*w0+lat_vector[3]*w1+lat_vector[5]*w2)/w_sum;
						if (PeMacros.PE_ABS(lat)>1e10)
							ok = -1;
					}
				}
				else
				{
					ok = -1;
				}
				if (0 == ok)
				{
					neg_x = x<0.0;
					neg_y = y<0.0;
					
					// In tov units, step 0 solves y = lat + faw·sin(lat) for lat, and step 1
					// solves x = mtf·lon + 2·faw·cos(lat)·sin(lon/2) for lon. Each step holds faw
					// fixed from the current estimate.
					x = PeMacros.PE_ABS(x)/tov;
					y = PeMacros.PE_ABS(y)/tov;
					
					for (iter=0; iter<max_iter; iter++)
					{
						for (step=0; step<2; step++)
						{
							if (0 == step)
							{
								cos_w = Math.Cos(lat)*Math.Cos(lon/2.0);
							}
							else
							{
								cos_lat = Math.Cos(new_lat);
								cos_w = cos_lat*Math.Cos(lon/2.0);
							}
							// a is the Aitoff angle; below 1e-10, faw takes its limit of 1, as in
							// forward.
							sin_w = Math.Sqrt(1.0 - cos_w*cos_w);
							/* Find the angle whose cosine is the adjusted width */
							a = Math.Atan2(sin_w, cos_w);
							if (a < 1e-10)
							{
								faw = 1.0;
							}
							else
							{
								/* Divide by the sine of that angle */
								faw = a/sin_w;
							}
							
							if (0 == step)
							{
								target = y;
								value = lat;
								coef = 1.0;
								amp = faw;
								freq = 1.0;
							}
							else
							{
								target = x;
								value = lon;
								coef = mtf;
								amp = faw*2.0*cos_lat;
								freq = 0.5;
							}
							scaled = false;
							freq0 = freq;
							// When |target| > 1, the equation is divided by target and solved in u
							// = freq·value, which makes the 1e-12 residual test relative. value is
							// divided by freq0 afterwards to return to the original variable.
							if (PeMacros.PE_ABS(target)>1.0)
							{
								scaled = true;
								value *= freq;
								coef /= freq*target;
								amp /= target;
								freq = 1.0;
								target = 1.0;
							}
							
							/* Newton-Raphson iteration loop */
							converged = false;
							for (n=0; n<100; n++)
							{
								resid = target - coef*value - amp*Math.Sin(freq*value);
								deriv = 0.0 - coef - amp*freq*Math.Cos(freq*value);
								dvalue = resid/deriv;
								
								/* Check to see if the step is growing without bound */
								if (PeMacros.PE_ABS(dvalue) > 1e12)
									break;
								value -= dvalue;
								
								if (PeMacros.PE_ABS(resid) <= 1e-12)
								{
									converged = true;
									if (!scaled)
										break;
									value /= freq0;
									break;
								}
							}
							
							// If either Newton solve fails to converge, the outer loop stops and
							// the point becomes NaN.
							if (!converged) break;
							
							if (0 == step)
							{
								new_lat = value;
							}
							else
							{
								new_lon = value;
							}
						}
						
						dist = 9999.0;
						if (!converged) break;
						
						dy0 = new_lat-lat;
						dx0 = (new_lon-lon)*Math.Cos(new_lat/2.0);
						
						// dist measures the move between estimates, with the longitude part scaled
						// by cos(new_lat/2), multiplied by the coef left from the last solve.
						dist = Math.Sqrt(dx0*dx0 + dy0*dy0)*coef;
						
						/* We must do another iteration, get a new set of coordinates */
						if (iter > 1)
						{
							// From the third pass on, each new estimate is averaged with the
							// previous one, halving every step between the two coupled solves.
							lon = (new_lon+lon)/2.0;
							lat = (new_lat+lat)/2.0;
						}
						else
						{
							lon = new_lon;
							lat = new_lat;
						}
						
						/* Exit if this is close enough */
						if (dist <= tol) break;
					}
					
					// Acceptance needs both a converged last solve and a dist that PE_ZERO treats
					// as zero; running out of iterations with a larger dist yields NaN.
					if (converged && PeMacros.PE_ZERO(dist))
					{
						if (neg_x)
							lon = -lon;
						if (neg_y)
							lat = -lat;
						longitude = lon;
						latitude = lat;
						
						// With a zero central meridian, a result beyond ±π by less than 2e-7 is
						// set to ±π with the longitude's sign rather than wrapped by delta. The
						// -1.0 sends every other case to delta.
						lon = (central_meridian == 0.0) ? PeMacros.PE_ABS(longitude) - Math.PI : -1.0;
						
						if ((lon > 0.0) && (lon < 2e-7))
						{
							coord[j,0] = PeMacros.PE_SGN(Math.PI, longitude);
						}
						else
						{
							coord[j,0] = PeMath.delta(longitude+central_meridian);
						}
						coord[j,1] = latitude;
						i++;
					}
					else
					{
						longitude = Double.NaN;
						latitude = Double.NaN;
						coord[j,0] = longitude;
						coord[j,1] = latitude;
					}
				}
				else
				{
					longitude = Double.NaN;
					latitude = Double.NaN;
					coord[j,0] = longitude;
					coord[j,1] = latitude;
				}
			}
			// i counts only points that produced a coordinate; NaN outputs are excluded.
			return (i);
		}
		/* pp_wintri_cons to compute a set of constants for use
		by the inverse function
		*/
		internal static PeConstants constants(double[] sph, double[] parm)
		{
            PeConstants constants = new PeConstants();
            double d2r = Math.PI/180.0;
			
			int n_width = 11,
				n_height = 11;
			double step_lat = 10*d2r,
				step_lon = 20*d2r;
			
			double radius = sph[0];
			double lat, lon;
			double [,] lat_lon = new double[n_width*n_height,2];
			double central_meridian = parm[2];
			
			// ivals holds two size entries and then x, y pairs for 121 nodes, 244 ints in all;
			// dvals holds mtf and tov, which is the layout inverse reads.
			int isz = n_width*n_height*2 + 2;
			int dsz = 2;
			
			constants.ivals = new int[isz];
			constants.dvals = new double[dsz];
			
			constants.ivals[0] = isz;
			constants.ivals[1] = dsz;
			
			double mtf = Math.Cos(parm[3]);
			double tov = radius/2.0;
			constants.dvals[0] = mtf;
			constants.dvals[1] = tov;
			
			lat = 0.0;
			int i;
			int j, pp;
			for (i=0;i<n_height;i++)
			{
				lon = 0.0;
				for (j=0; j<n_width; j++)
				{
					pp = i*n_width+j;
                    lat_lon[pp,0] = PeMath.delta(lon+central_meridian);
                    lat_lon[pp,1] = lat;
					lon += step_lon;
				}
				lat += step_lat;
			}
			
			int npts = n_width*n_height;
			forward(sph, parm, npts, lat_lon, null, null);
			
			int h2_size;
			int n_prime;
			int k;
			int cell;
			
			// This repeats inverse's local grid build, scaling and border adjustments, offset by 2
			// for the size entries, so the two must change together.
			i = 2;
			for (j=0;j<npts; j++)
			{
				constants.ivals[i++] = (int) (PeMacros.PE_ABS(lat_lon[j,0])/tov*100000+0.5);
				constants.ivals[i++] = (int) (PeMacros.PE_ABS(lat_lon[j,1])/tov*100000+0.5);
			}
			
			h2_size = 2*n_width;
			int last_col = n_width-1;
			int last_row = n_height-1;
			j = (n_height-1)*n_width;
			i=2;
			for (pp=0; pp<last_col; pp++)
			{
				n_prime = 2*(j+pp);
				k = i+n_prime+1;
				constants.ivals[k] = constants.ivals[k-h2_size] + 1;
				k = i+n_prime;
				constants.ivals[k] = constants.ivals[k-h2_size];
			}
			n_prime = 2*(j+last_col);
			k = i+n_prime+1;
			constants.ivals[k] = constants.ivals[k-2];
			for (pp=0; pp<last_row; pp++)
			{
				n_prime = 2*(pp*n_width+last_col);
				k = i+n_prime;
				cell = constants.ivals[k-2];
				constants.ivals[k] = cell + cell/36;
				k = i+n_prime+1;
				constants.ivals[k] = constants.ivals[k-2];
			}
			n_prime = 2*(last_row*n_width+last_col);
			k = i+n_prime;
			constants.ivals[k] = constants.ivals[k-h2_size];
			return constants;
		}
		
		internal static PeProjListEntry vector = new PeProjListEntry(
			(int) PeProjectionDefs.PE_PRJ_WINKEL_TRIPEL,					/* code */
			"ESRI" /* pe_id_authority */,
			"10.1.0" /* pe_version */,
			"Winkel_Tripel" /* name */,
			new PeProjectionFunction(forward),
			new PeProjectionFunction(inverse),
			new PePCSConstFunction(constants)
            );
	}
}
