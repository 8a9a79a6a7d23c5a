/*
 * Builds horizon outlines for projected coordinate systems as closed lists of (longitude,
 * latitude) pairs in radians. circleSetup outlines a circle of angular radius sigma_include about
 * (lamc, phic); it handles a pole centre and an equator-centred hemisphere itself and otherwise
 * reorders the ring from PeHorizonGCSrtns.circleSetup. Three world routines trace left and right
 * edges set in from ±PI by radian_delta, and they differ in how they treat the poles. conic1
 * chooses an outline from two standard parallels. Each non-null result is a one-element array
 * whose horizon has nump 1 and inclusive 1.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHorizonPCSrtns
	{
		internal static PeHorizon[] circleSetup(double a, double e2, double lamc, double phic, double sigma_include, double delta_degrees)
		{
			PeHorizon[] outl = null, gcshor = null;
			double deg2rad = 0.17453292519943295e-1;
			int n, i, j, k;
			double lon, lat, delta_lon, sigma;

			// With the centre at a pole, within PE_EQ's tolerance, the circle is the parallel PI/2
			// - sigma_include, moved into the centre's hemisphere by PE_SGN(1.0, phic).
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(phic), PeDefs.PE_PI2))
			{
				lat = (PeDefs.PE_PI2 - sigma_include) * PeMacros.PE_SGN(1.0, phic);
				// For 1° steps n = 360, which gives a 361-point ring in this case and the next.
				n = (int)(360.0 / delta_degrees + 0.5);
				
				if ((outl = new PeHorizon[1]) != null)
				{
					if ((outl[0] = new PeHorizon()) != null)
					{
						outl[0].nump = 1;
						outl[0].kind = 1;
						outl[0].inclusive = 1;
						outl[0].replicate = 0;
						outl[0].size = n + 1;
						if ((outl[0].coord = new double[outl[0].size, 2]) != null)
						{
							// For a northern centre the longitude starts at PI and steps westward,
							// stopping at -PI + 1° for 1° steps. A southern centre mirrors this.
							// The ring then closes on its first point.
							lon = PeMacros.PE_SGN(3.141592653589793, phic);
							delta_lon = deg2rad * -PeMacros.PE_SGN(delta_degrees, phic);

							for (i=0; i < n; ++i)
							{
								outl[0].coord[i,0] = lon;
								outl[0].coord[i,1] = lat;

								lon += delta_lon;
							}

							outl[0].coord[i,0] = outl[0].coord[0,0];
							outl[0].coord[i,1] = outl[0].coord[0,1];
						}
						else
						{
							outl = null;
						}
					}
				}
			}
			else if (PeMacros.PE_EQ(sigma_include, PeDefs.PE_PI2) && PeMacros.PE_ZERO(phic))
			{
				// A hemisphere centred on the equator is bounded by the meridians lamc ± PI/2,
				// which meet at both poles.
				n = (int)(360.0 / delta_degrees + 0.5);

				if ((outl = new PeHorizon[1]) != null)
				{
					if ((outl[0] = new PeHorizon()) != null)
					{
						outl[0].nump = 1;
						outl[0].kind = 1;
						outl[0].inclusive = 1;
						outl[0].replicate = 0;
						outl[0].size = n + 1;
						if ((outl[0].coord = new double[outl[0].size, 2]) != null)
						{
							outl[0].coord[0,0] = lamc;
							outl[0].coord[0,1] = PeDefs.PE_PI2;

							// k is the index of the south pole. For 1° steps k = 180: points
							// 1..179 fall from 89° to -89° on lamc + PI/2, and points 181..359
							// climb back on lamc - PI/2.
							k = n / 2;

							for (i=1; i < k; ++i)
							{
								outl[0].coord[i,0] = lamc + PeDefs.PE_PI2;
								outl[0].coord[i,1] = PeDefs.PE_PI2 - ((double)i * delta_degrees * deg2rad);
							}

							outl[0].coord[k,0] = lamc;
							outl[0].coord[k,1] = - PeDefs.PE_PI2;

							for (i=k + 1; i < n; ++i)
							{
								outl[0].coord[i,0] = lamc - PeDefs.PE_PI2;
								outl[0].coord[i,1] = - PeDefs.PE_PI2 + ((double)(i - k) * delta_degrees * deg2rad);
							}

							outl[0].coord[n,0] = lamc;
							outl[0].coord[n,1] = PeDefs.PE_PI2;
						}
						else
						{
							outl = null;
						}
					}
				}
			}
			else
			{
				// In the general case the GCS routine gets 0 where e2 would go. If it returns
				// null, so does this method.
				gcshor = PeHorizonGCSrtns.circleSetup(a, 0, lamc, phic, sigma_include, delta_degrees);

				if ((outl = new PeHorizon[1]) != null && gcshor != null)
				{
					if ((outl[0] = new PeHorizon()) != null)
					{
						outl[0].nump = 1;
						outl[0].kind = 1;
						outl[0].inclusive = 1;
						outl[0].replicate = 0;

						// For sigma_include up to PI/2 the nearer pole lies PI/2 - |phic| from the
						// centre. |phic| equal to sigma puts that pole on the circle, a smaller
						// |phic| leaves it outside, and a larger one encloses it.
						sigma = PeMacros.PE_ABS(PeDefs.PE_PI2 - sigma_include);

						// With the edge on a pole and a 361-point source, n = 360. The inclusive
						// branch copies source points 0..358, and the other branch copies points
						// 359 down to 1. Either way index 359 repeats index 0.
						if (PeMacros.PE_EQ(PeMacros.PE_ABS(phic), sigma))
						{
							n = gcshor[0].size - 1;
							outl[0].size = n;
							if ((outl[0].coord = new double[outl[0].size, 2]) != null)
							{
								if (gcshor[0].inclusive != 0)
								{
									for (i=0; i < n - 1; ++i)
									{
										outl[0].coord[i,0] = gcshor[0].coord[i,0];
										outl[0].coord[i,1] = gcshor[0].coord[i,1];
									}
									n--;
									outl[0].coord[n,0] = outl[0].coord[0,0];
									outl[0].coord[n,1] = outl[0].coord[0,1];
								}
								else
								{
									for (i = n - 1, j = 0; i > 0; --i, ++j)
									{
										outl[0].coord[j,0] = gcshor[0].coord[i,0];
										outl[0].coord[j,1] = gcshor[0].coord[i,1];
									}
									n--;
									outl[0].coord[n,0] = outl[0].coord[0,0];
									outl[0].coord[n,1] = outl[0].coord[0,1];
								}
							}
							else
							{
								outl = null;
							}
						}
						else if (PeMacros.PE_ABS(phic) < sigma)
						{
							// With the pole outside, the whole source ring is copied, reversed
							// when the source is not marked inclusive. The output is marked
							// inclusive either way.
							n = gcshor[0].size;
							outl[0].size = n;
							if ((outl[0].coord = new double[outl[0].size, 2]) != null)
							{
								if (gcshor[0].inclusive != 0)
								{
									for (i=0; i < n; ++i)
									{
										outl[0].coord[i,0] = gcshor[0].coord[i,0];
										outl[0].coord[i,1] = gcshor[0].coord[i,1];
									}
								}
								else
								{
									for (i = 0, j = n - 1; i < n; ++i, --j)
									{
										outl[0].coord[i,0] = gcshor[0].coord[j,0];
										outl[0].coord[i,1] = gcshor[0].coord[j,1];
									}
								}
							}
							else
							{
								outl = null;
							}
						}
						else if (PeMacros.PE_ABS(phic) > sigma)
						{
							// With the pole enclosed, the size comes from delta_degrees rather
							// than from the source, so n = 358 for 1° steps. Source points 1..357
							// are copied forward or backward, and index 357 repeats the first
							// stored point.
							n = (int)(360.0 / delta_degrees + 0.5);
							n -= 2;
							outl[0].size = n;
							if ((outl[0].coord = new double[outl[0].size, 2]) != null)
							{
								if (gcshor[0].inclusive != 0)
								{
									for (i = 0, j = 1; j < n; ++i, ++j)
									{
										outl[0].coord[i,0] = gcshor[0].coord[j,0];
										outl[0].coord[i,1] = gcshor[0].coord[j,1];
									}
								}
								else
								{
									for (i = 0, j = n - 1; j > 0; ++i, --j)
									{
										outl[0].coord[i,0] = gcshor[0].coord[j,0];
										outl[0].coord[i,1] = gcshor[0].coord[j,1];
									}
								}
								outl[0].coord[i,0] = outl[0].coord[0,0];
								outl[0].coord[i,1] = outl[0].coord[0,1];
							}
							else
							{
								outl = null;
							}
						}
					}
				}
				else
				{
					if (outl != null)
					{
						outl = null;
					}
				}
			}

			// Only the temporary source ring is cleared, because outl holds its own copies.
			if (gcshor != null)
			{
				gcshor[0].coord = null;
				gcshor = null;
			}

			return outl;
		}


		/* Construct an ungridded horizon about North and South Poles. 
		*/
		internal static PeHorizon[] worldPointPolesSetup(double delta_degrees, double radian_delta)
		{
			PeHorizon[] worldhor = null;
			double deg2rad = 0.17453292519943295e-1;
			double polar_cutoff_deg = 1.0;
			double phi = 0.0, phi_start;
			double delta;
			// Within polar_cutoff_deg of each pole the steps are 0.1° (polar_io = 10), and between
			// those zones the steps are delta_degrees. For 1° steps equa_io = 178, num_coord =
			// 397, and the north pole sits at index 198.
			int    polar_io = (int)(polar_cutoff_deg / 0.1e0 + 0.5);
			int    equa_io  = (int)((180.0 - 2.0 * polar_cutoff_deg) / delta_degrees + 0.5);
			int    num_coord = 2 * (equa_io + 2 * polar_io) + 1;
			int    i, k;

			if ((worldhor = new PeHorizon[1]) != null)
			{
				if ((worldhor[0] = new PeHorizon()) != null)
				{
					worldhor[0].nump = 1;
					worldhor[0].kind = 1;
					worldhor[0].inclusive = 1;
					worldhor[0].replicate = 0;
					worldhor[0].size = num_coord;

					if ((worldhor[0].coord = new double[worldhor[0].size, 2]) != null)
					{
						/* Start at the South pole at longitude = 0.
						----*/
						worldhor[0].coord[0,0] = 0.0;
						worldhor[0].coord[0,1] = -PeDefs.PE_PI2;

						delta = deg2rad * 0.1e0;

						// The left edge runs at -PI + radian_delta and climbs here from -90° to
						// -89°.
						for (i = 1, k = 1; i <= polar_io; ++i, ++k)
						{
							phi = -PeDefs.PE_PI2 + ((double)i * delta);
							worldhor[0].coord[k,0] = -PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						// polar_io is reused as the middle step count and reset before each polar
						// stretch. With 1° steps this stretch goes from -89° to 89°.
						delta = deg2rad * delta_degrees;
						polar_io = (int)((180.0 - 2.0 * polar_cutoff_deg) / 
										delta_degrees + 0.5);

						phi_start = phi;

						for (i = 1; i <= polar_io; ++i, ++k)
						{
							phi = phi_start + ((double)i * delta);
							worldhor[0].coord[k,0] = -PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						delta = deg2rad * 0.1e0;
						polar_io = (int)(polar_cutoff_deg / 0.1e0 + 0.5);
						phi_start = phi;

						// The loop uses i < polar_io, so it stops at 89.9°; the pole point
						// follows.
						for (i = 1; i < polar_io; ++i, ++k)
						{
							phi = phi_start + ((double)i * delta);
							worldhor[0].coord[k,0] = -PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						// Each pole is a single point at longitude 0 that joins the left edge to
						// the right edge at PI - radian_delta.
						worldhor[0].coord[k,0] = 0.0;
						worldhor[0].coord[k,1] = PeDefs.PE_PI2;

						for (i = 1, ++k; i <= polar_io; ++i, ++k)
						{
							phi = PeDefs.PE_PI2 - ((double)i * delta);
							worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						delta = deg2rad * delta_degrees;
						polar_io = (int)((180.0 - 2.0 * polar_cutoff_deg) / 
										delta_degrees + 0.5);

						phi_start = phi;

						for (i = 1; i <= polar_io; ++i, ++k)
						{
							phi = phi_start - ((double)i * delta);
							worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						delta = deg2rad * 0.1e0;
						polar_io = (int)(polar_cutoff_deg / 0.1e0 + 0.5);
						phi_start = phi;

						for (i = 1; i < polar_io; ++i, ++k)
						{
							phi = phi_start - ((double)i * delta);
							worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						// The ring closes on its starting south-pole point.
						worldhor[0].coord[k,0] = 0.0;
						worldhor[0].coord[k,1] = - PeDefs.PE_PI2;
					}
				}
			}

			return worldhor;
		}

		/* Construct an ungridded horizon about North and South Poles like
		** the one above, but make the polar lines straight - that is, do not
		** curve to the equator lines.
		*/
		internal static PeHorizon[] worldStraightLinePolesSetup(double delta_degrees, 
										double delta_degrees_polar, 
										double cutoff_latitude_degrees,
										double radian_delta)
		{
			PeHorizon[] worldhor = null;
			double deg2rad = 0.17453292519943295e-1;
			double phi = 0.0, phi_start;
			double polar_delta;
			double equator_delta;
			int    num_coord, ii, k;
			int lat_io;
			int polar_io;

			// The cutoff's sign is dropped, so both hemispheres use the same band.
			cutoff_latitude_degrees = PeMacros.PE_ABS (cutoff_latitude_degrees);
			lat_io = (int)(cutoff_latitude_degrees / delta_degrees + 0.5);
			polar_io = (int)((90.0 - cutoff_latitude_degrees) / delta_degrees_polar + 0.5);
			// The count covers two edges of 2 * (lat_io + polar_io) - 1 inner points each, four
			// pole corners and a repeat of the start. For example, cutoff 85, delta 5 and polar
			// delta 0.5 give lat_io = 17, polar_io = 10 and 111 points. lat_io is then doubled so
			// that one loop spans -cutoff to +cutoff.
			num_coord = (lat_io + polar_io) * 4 + 3 ;
			lat_io *= 2;

			if ((worldhor = new PeHorizon[1]) != null)
			{
				if ((worldhor[0] = new PeHorizon()) != null)
				{
					worldhor[0].nump = 1;
					worldhor[0].kind = 1;
					worldhor[0].inclusive   = 1;
					worldhor[0].replicate   = 0;
					worldhor[0].size        = num_coord;

					if ((worldhor[0].coord = new double[worldhor[0].size, 2]) != null)
					{
						/* Start at the South pole at longitude -180.
						----*/
						worldhor[0].coord[0,0] = - PeDefs.PE_PI + radian_delta;
						worldhor[0].coord[0,1] = - PeDefs.PE_PI2;

						
						polar_delta = deg2rad * delta_degrees_polar;
						// Each stretch continues from the latitude where the previous one stopped,
						// so rounding in lat_io or polar_io moves the later points instead of
						// snapping them to the cutoff.
						for (ii = 1, k = 1; ii <= polar_io; ++ii, ++k)
						{
							phi = - PeDefs.PE_PI2 + ((double)ii * polar_delta);
							worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						equator_delta = deg2rad * delta_degrees;
						phi_start = phi;
						for (ii = 1; ii <= lat_io; ++ii, ++k)
						{
							phi = phi_start + ((double)ii * equator_delta);
							worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						polar_delta = deg2rad * delta_degrees_polar;
						phi_start = phi;
						for (ii = 1; ii < polar_io; ++ii, ++k)
						{
							phi = phi_start + ((double)ii * polar_delta);
							worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						// Each pole is a straight segment at ±PI/2 from the left-edge longitude to
						// the right-edge longitude, with no points in between.
						worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
						worldhor[0].coord[k,1] = PeDefs.PE_PI2;

						k++;
						worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
						worldhor[0].coord[k,1] = PeDefs.PE_PI2;

						polar_delta = deg2rad * delta_degrees_polar;
						for (ii = 1, ++k; ii <= polar_io; ++ii, ++k)
						{
							phi = PeDefs.PE_PI2 - ((double)ii * polar_delta);
							worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						equator_delta = deg2rad * delta_degrees;
						phi_start = phi;
						for (ii = 1; ii <= lat_io; ++ii, ++k)
						{
							phi = phi_start - ((double)ii * equator_delta);
							worldhor[0].coord[k,0] =  PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						polar_delta = deg2rad * delta_degrees_polar;
						phi_start = phi;
						for (ii = 1; ii < polar_io; ++ii, ++k)
						{
							phi = phi_start - ((double)ii * polar_delta);
							worldhor[0].coord[k,0] =  PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;
						}

						worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
						worldhor[0].coord[k,1] = - PeDefs.PE_PI2;

						k++;
						worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
						worldhor[0].coord[k,1] = - PeDefs.PE_PI2;
					}
				}
			}

			return worldhor;
		}

		/* Construct a curved ungridded horizon about North and South Poles like
		** the one above with no space for pole caps.  Have poles come to a point instead.
		*/
		internal static PeHorizon[] worldCurvedLinepolesSetup (double delta_degrees, double radian_delta)
		{
			PeHorizon[] worldhor = null;
			double deg2rad = 0.17453292519943295e-1;
			double lam, phi = 0.0;
			double equator_delta = (double)delta_degrees * deg2rad;
			int    i, k;

			// The ring runs along the left edge, the north line, the right edge and the south line
			// in delta_degrees steps, then adds one closing point. For 1° steps that is 1081
			// points.
			int    num_coord = (int)(1080 / delta_degrees + .5) + 1;

			if ((worldhor = new PeHorizon[1]) != null)
			{
				if ((worldhor[0] = new PeHorizon()) != null)
				{
					worldhor[0].nump = 1;
					worldhor[0].kind = 1;
					worldhor[0].inclusive = 1;
					worldhor[0].replicate = 0;
					worldhor[0].size        = num_coord;

					if ((worldhor[0].coord = new double[worldhor[0].size, 2]) != null)
					{
						/* Construct the left and the right edge, moving the form pole to pole.
						----*/
						
						int	max_f = (int)(180.0 / delta_degrees + .5);

						equator_delta = (0.17453292519943295e-1)*delta_degrees;

						// The left edge climbs from -90° to 89° for 1° steps, and the north corner
						// follows at index 180.
						for (i = 0, k = 0; i < max_f; ++i, ++k)
						{
							phi = - PeDefs.PE_PI2 + ((double)i * equator_delta);

							worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
							worldhor[0].coord[k,1] = phi;

						}

						/* Go to the north edge.
						*/
						worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
						worldhor[0].coord[k,1] = PeDefs.PE_PI2;

						// Along latitude PI/2 the longitude runs from -PI + delta up to PI -
						// delta, at indices 181..539 for 1° steps.
						max_f = (int)(360.0 / delta_degrees + .5);

						for (i = 1, ++k; i < max_f; ++i, ++k)
						{
							lam = - PeDefs.PE_PI + ((double)i * equator_delta);

							worldhor[0].coord[k,0] = lam;
							worldhor[0].coord[k,1] = PeDefs.PE_PI2;
						}

						max_f = (int)(180.0 / delta_degrees + .5);

						/* Go to the east edge.
						*/
						worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
						worldhor[0].coord[k,1] = PeDefs.PE_PI2;

						// The right edge descends from its north corner at index 540 to -89°.
						for (i = 1, ++k; i < max_f; ++i, ++k)
						{
							phi = PeDefs.PE_PI2 - ((double)i * equator_delta);

							worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
							worldhor[0].coord[k,1] = phi;

						}

						/* Go to the south edge and along it.
						*/
						worldhor[0].coord[k,0] = PeDefs.PE_PI - radian_delta;
						worldhor[0].coord[k,1] = - PeDefs.PE_PI2;

						max_f = (int)(360.0 / delta_degrees + .5);

						// The south line runs back to -PI + delta, and index 1080 returns to the
						// starting corner.
						for (i = 1, ++k; i < max_f; ++i, ++k)
						{
							lam = 3.141592653589793 - ((double)i * equator_delta);

							worldhor[0].coord[k,0] = lam;
							worldhor[0].coord[k,1] = - PeDefs.PE_PI2;

						}

						/* Close the outline at the starting point.
						*/
						worldhor[0].coord[k,0] = - PeDefs.PE_PI + radian_delta;
						worldhor[0].coord[k,1] = - PeDefs.PE_PI2;

					}
				}
			}

			return worldhor;
		}


/*
* Compute the horizon line for conic projections. If the projection is
* tangent, or if both parallels are symmetric, or if one parallel is
* +- 90, then the horizon line is a great circle. Otherwise, it could
* go around one pole (standard parallels different hemispheres) or two
* poles (standard parallels both same hemisphere). If it goes around
* one pole, the pole will be inside, but outside if it goes around two
* poles.
*/
		internal static PeHorizon[] conic1(double[] sph, double[] parm)
		{
			// The shape is chosen from the standard parallels in parm[3] and parm[4]. Runs along a
			// pole use 0.25° steps, so 360° takes 1440 steps.
			PeHorizon[] outl = null;
			double a = sph[0];
			double e2 = sph[1];
			double k0 = parm[2];
			double es = parm[6];
			double lat1 = parm[3];
			double lat2 = parm[4];
			double delta_degrees = 0.25;
			double deg2rad = 0.17453292519943295e-1;
			double lat, side;
			int io;
			int am, i, j;
			double delta;
			double t, t1;
			double lon;

			// When both parallels sit at the same pole, the outline is the opposite pole's line:
			// 1441 points, with longitude running from PI*side toward -PI*side and closing on the
			// first point.
			if (PeMacros.PE_EQ(lat1, lat2) && PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2))
			{
				if ((outl = new PeHorizon[1]) != null)
				{
					am = (int)(360.0 / delta_degrees + 0.5) + 1;

					if (lat1 > 0.0) side = 1.0;
					else side = -1.0;
				
					lat = (-PeDefs.PE_PI2) * side;
				
					if ((outl[0] = new PeHorizon()) != null)
					{
						outl[0].nump = 1;
						outl[0].kind = 1;
						outl[0].inclusive = 1;
						outl[0].size = am;
						if ((outl[0].coord = new double[outl[0].size, 2]) != null)
						{
							delta = deg2rad * delta_degrees;
							io  = am - 1;
							for (i = 0; i < io; ++i)
							{
								lon = ((double)PeDefs.PE_PI - (double)i * delta) * side;

								outl[0].coord[i,0] = lon;
								outl[0].coord[i,1] = lat;
							}		
							outl[0].coord[io,0] = outl[0].coord[0,0];
							outl[0].coord[io,1] = lat;
						}
						else
						{
							outl = null;
						}
					}
				}
			}

			/* Check for symmetric. */
			else if (PeMacros.PE_EQ(lat1, -lat2))
			{
				/* Standard parallels are symmetric, the line is the
				   great circle of the equator. */
				if (!PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2))
				{
					// Parallels that mirror each other away from the poles give a two-point, kind
					// 0 horizon holding the corners (-PI, -PI/2) and (PI, PI/2). Parallels at
					// opposite poles fail the inner check and return null.
					if ((outl = new PeHorizon[1]) != null)
					{
						if ((outl[0] = new PeHorizon()) != null)
						{
							outl[0].nump   = 1;
							outl[0].kind   = 0;
							outl[0].inclusive   = 1;
							outl[0].size   = 2;
							if ((outl[0].coord = new double[outl[0].size, 2]) != null)
							{

								outl[0].coord[0,0] = - 3.1415926535895933;
								outl[0].coord[0,1] = - PeDefs.PE_PI2;
								outl[0].coord[1,0] = 3.1415926535895933;
								outl[0].coord[1,1] = PeDefs.PE_PI2;
							}
							else
							{
								outl = null;
							}
						}
					}
				}
			}

			/* Check if one parallel is at the pole. */
			else if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2) || 
					PeMacros.PE_EQ(PeMacros.PE_ABS(lat2), PeDefs.PE_PI2))
			{
				if ((outl = new PeHorizon[1]) != null)
				{
					// When one parallel is at a pole, side picks that pole and lat is the opposite
					// pole. Index 0 is PI*side, indices 1..1439 step across, 1440 is -PI*side,
					// 1441 is longitude 0 at the polar parallel's pole, and 1442 closes the ring.
					am = (int)(360.0 / delta_degrees + 0.5) + 3;

					if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat1), PeDefs.PE_PI2))
					{
						if (lat1 > 0.0) side = 1.0;
						else side = -1.0;
					}
					else
					{
						if (lat2 > 0.0) side = 1.0;
						else side = -1.0;
					}

					lat = (-PeDefs.PE_PI2) * side;
				
					if ((outl[0] = new PeHorizon()) != null)
					{
						outl[0].nump = 1;
						outl[0].kind = 1;
						outl[0].inclusive = 1;
						outl[0].size = am;
						if ((outl[0].coord = new double[outl[0].size, 2]) != null)
						{
							outl[0].coord[0,0] =  3.1415926535895933 * side;
							outl[0].coord[0,1] = lat;

							delta = deg2rad * delta_degrees;
							io = am - 3;

							for (i = 1; i < io; ++i)
							{
								lon = ((double)PeDefs.PE_PI - (double)i * delta) * side;

								outl[0].coord[i,0] = lon;
								outl[0].coord[i,1] = lat;
							}
							outl[0].coord[io,0] = -3.1415926535895933 * side;
							outl[0].coord[io,1] = lat;
					
							++io;

							outl[0].coord[io,0] = 0.0;
							outl[0].coord[io,1] = PeDefs.PE_PI2 * side;

							++io;
							outl[0].coord[io,0] = outl[0].coord[0, 0];
							outl[0].coord[io,1] = lat;
						}
						else
						{
							outl = null;
						}
					}
				}
			}

			/* Otherwise the line goes around both poles. */
			else
			{
				if ((outl = new PeHorizon[1]) != null)
				{
					// Neither parallel is at a pole, so the outline makes two passes of 1440 steps
					// and holds 2883 points.
					am = (int)(720.0 / delta_degrees + 0.5) + 3;

					if (lat1 > 0.0) side = 1.0;
					else side = -1.0;

					lat = (-PeDefs.PE_PI2) * side;

					// side is replaced by the sign of the parallel farther from the equator, and
					// lat becomes the pole opposite it.
					if (PeMacros.PE_ABS(lat1) > PeMacros.PE_ABS(lat2)) side = (lat1 > 0.0 ? 1.0 : -1.0);
					else side = (lat2 > 0.0 ? 1.0 : -1.0);

					lat = - PeDefs.PE_PI2 * side;

					t = -lat;
					// t is that parallel's own pole. t1 shifts t by PE_SGN(2.0e-6, -lat), so the
					// return pass runs just off that pole line rather than on it.
					t1 = t - PeMacros.PE_SGN(2.0e-6, -lat);

					if ((outl[0] = new PeHorizon()) != null)
					{
						outl[0].nump = 1;
						outl[0].kind = 1;
						outl[0].inclusive = 1;
						outl[0].size = am;
						if ((outl[0].coord = new double[outl[0].size, 2]) != null)
						{
							outl[0].coord[0,0] =  3.1415926535895933 * side;
							outl[0].coord[0,1] = lat;
							delta = deg2rad * delta_degrees;

							am = (int)(360.0 / delta_degrees + 0.5);
						 						
							for (i = 1, j = 1; i < am; ++i, ++j)
							{
								lon = ((double)PeDefs.PE_PI - (double)i * delta) * side;

								outl[0].coord[j,0] = lon;
								outl[0].coord[j,1] = lat;
							}
							// Index 1440 ends the first pass at -PI*side, and index 1441 moves to
							// the same longitude on t1.
							outl[0].coord[j,0] = - 3.1415926535895933 * side;
							outl[0].coord[j,1] = lat;
					
							j++;
					
							outl[0].coord[j,0] = - 3.1415926535895933 * side;
							outl[0].coord[j,1] = t1;

							// The second pass fills indices 1442..2880 going the other way. Index
							// 2881 is PI*side on t1, and index 2882 closes on the first point.
							for (i = 1, ++j; i < am; ++i, ++j)
							{
								lon = ((double)-PeDefs.PE_PI + (double)i * delta) * side;

								outl[0].coord[j,0] = lon;
								outl[0].coord[j,1] = t1;
							}

							outl[0].coord[j,0] =   3.1415926535895933 * side;
							outl[0].coord[j,1] = t1;

							++j;
			
							outl[0].coord[j,0] = outl[0].coord[0, 0];
							outl[0].coord[j,1] = lat;
						}
						else
						{
							outl = null;
						}
					}
				}
			}
			return(outl);
		}
	}
}
