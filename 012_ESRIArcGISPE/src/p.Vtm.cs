namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Vertical shifts from geoid-height grids: constants, the interpolation kernels, and the walk
	/// over points.
	/// </summary>
	class PeVtm /* vertical grid shift for geoid height model */
	{
		internal const int PE_VTM_HDR_MAGIC = (0x112b0113);
		internal const int PE_VTM_HDR_INFO_LEN = (128);
		internal const int PE_VTM_LATITUDE_S_TO_N = (1);
		internal const int PE_VTM_LATITUDE_N_TO_S = (2);

		internal const int PE_VTM_DISTANCE_ABOVE = (1);
		internal const int PE_VTM_DISTANCE_TO_ADD = (2);

		internal const int PE_VTM_HDR_IVALS_NEEDED = (12);
		internal const int PE_VTM_HDR_DVALS_NEEDED = (9);

		internal const int PE_VTM_INTERP_BILINEAR = (1);
		internal const int PE_VTM_INTERP_NAT_SPLINE = (2);

		internal const int PE_VTM_INTERP_BIQUADRATIC = (3);
		internal const int PE_VTM_INTERP_BICUBIC = (4);

		internal const int PE_VTM_GRID_2X2 = (2);
		internal const int PE_VTM_GRID_3X3 = (3);
		internal const int PE_VTM_GRID_4X4 = (4);

		internal const int PE_VTM_FILE_HDR_LEN = (0);

		internal const string PE_VTM_STD_EXT = "vtd";
		internal const string PE_VTM_DIRECTORY = "vertical";

		internal static double interpolate(
		int interp,
		double dx,
		double dy,
		float[] heights
		)
		{
			// An unknown method gives 0 rather than an error; std_interpolate rejects unknown
			// methods before it gets here.
			switch (interp)
			{
			case PE_VTM_INTERP_BILINEAR:
				return interpolate_bilinear(dx, dy, heights);
			case PE_VTM_INTERP_NAT_SPLINE:
				return interpolate_natural_spline(dx, dy, heights);
			case PE_VTM_INTERP_BIQUADRATIC:
				return interpolate_biquadratic(dx, dy, heights);
			case PE_VTM_INTERP_BICUBIC:
				return interpolate_bicubic(dx, dy, heights);
			default:
				return (double)0;
			}
		}

		/// <summary>
		/// heights holds the 2x2 corners with f1 to the right of f0 and f2 below it; dx and dy run
		/// from 0 to 1 inside the cell.
		/// </summary>
		static double interpolate_bilinear(
		double dx,
		double dy,
		float[] heights
		)
		{
			double vd = 0;
			double f0 = heights[0];
			double f1 = heights[1];
			double f2 = heights[2];
			double f3 = heights[3];

			if (heights != null)
			{
				double dz10 = f1 - f0;
				double dz20 = f2 - f0;
				// This cross term makes the surface hit f3 exactly at dx = dy = 1.
				double dz32 = f3 - f1 + (f0 - f2);
				vd = f0 + dz10 * dx + dz20 * dy + dz32 * dx * dy;
			}
			return vd;
		}

		/// <summary>
		/// Blends the four corners with smoothstep weights 3t²-2t³. At dx = dy = 0.5 each weight is
		/// 0.25, so the result is the plain mean.
		/// </summary>
		static double interpolate_natural_spline(
		double dx,
		double dy,
		float[] heights
		)
		{
			double vd = 0.0;
			double f0 = (heights[0]);
			double f1 = (heights[1]);
			double f2 = (heights[2]);
			double f3 = (heights[3]);
			if (heights != null)
			{
				double dx2 = dx * dx;
				double dy2 = dy * dy;
				double cdx = 1.0 - dx;
				double cdy = 1.0 - dy;
				double cdx2 = cdx * cdx;
				double cdy2 = cdy * cdy;
				double ntdx = 3.0 - 2.0 * dx;
				double ntdy = 3.0 - 2.0 * dy;
				double cntdx = 3.0 - 2.0 * cdx;
				double cntdy = 3.0 - 2.0 * cdy;
				double weight0 = cdx2 * cdy2 * cntdx * cntdy;
				double weight2 = dy2 * cdx2 * ntdy * cntdx;
				double weight1 = dx2 * cdy2 * ntdx * cntdy;
				double weight3 = dx2 * dy2 * ntdx * ntdy;
				vd = f0 * weight0 + f2 * weight2 + f1 * weight1 + f3 * weight3;
			}
			return vd;
		}

		/// <summary>
		/// The values are used as polynomial coefficients in dx and dy, not as raw grid heights,
		/// and they are indexed row-major in powers of x.
		/// </summary>
		static double interpolate_biquadratic(
		double dx,
		double dy,
		float[] heights
		)
		{
			double vd = 0;
			double f0 = heights[0];
			double f1 = heights[1];
			double f2 = heights[2];
			double f3 = heights[3];
			double f4 = heights[4];
			double f5 = heights[5];
			double f6 = heights[6];
			double f7 = heights[7];
			double f8 = heights[8];
			if (heights != null)
			{
				double dx2 = dx * dx;
				double dy2 = dy * dy;
				vd = f0 + f1 * dx + f3 * dy + f2 * dx2 + f4 * dx * dy + f6 * dy2 + f5 * dx2 * dy + f7 * dx * dy2 + f8 * dx2 * dy2;
			}
			return vd;
		}

		/// <summary>
		/// These are sixteen polynomial coefficients: f[j*4+i] multiplies dx^i dy^j.
		/// </summary>
		static double interpolate_bicubic(
		double dx,
		double dy,
		float[] heights
		)
		{
			double vd = 0;
			double f0 = heights[0];
			double f1 = heights[1];
			double f2 = heights[2];
			double f3 = heights[3];
			double f4 = heights[4];
			double f5 = heights[5];
			double f6 = heights[6];
			double f7 = heights[7];
			double f8 = heights[8];
			double f9 = heights[9];
			double f10 = heights[10];
			double f11 = heights[11];
			double f12 = heights[12];
			double f13 = heights[13];
			double f14 = heights[14];
			double f15 = heights[15];
			if (heights != null)
			{
				double dx2 = dx * dx;
				double dx3 = dx * dx2;
				double dy2 = dy * dy;
				double dy3 = dy * dy2;
				
				vd = f0 + f1 * dx + f4 * dy + f2 * dx2 + f5 * dx * dy + f8 * dy2 + f6 * dx2 * dy + f9 * dx * dy2 + f10 * dx2 * dy2 + f3 * dx3 + f12 * dy3 + f7 * dx3 * dy + f13 * dx * dy3 + f11 * dx3 * dy2 + f14 * dx2 * dy3 + f15 * dx3 * dy3;
			}
			return vd;
		}
		/* standard implementation of PeVtm.interpolate function */
		internal static int std_interpolate(
		PeVtmHdr hdr,
		int interp,
		double lam,/* lon in deg */
		double phi,/* lat in deg */
		PeDouble sep /* separation */
		)
		{
			double left, top;
			float dx, dy;
			int point_x, point_y;
			int pad;
			int grid_size;
			int grid_size_sq;
			int i;
			float[] grid = new float[16];
			// left and top are fractional grid positions. For example, lam 10.3 with lonmin 0 and
			// delta 0.25 gives left 41.2, so column 41.
			left = (lam - hdr.lonmin) / hdr.delta_lon;
			top = (phi - hdr.latmin) / hdr.delta_lat;
			point_x = (int)left;
			point_y = (int)top;
			// The loop runs again only when undefined cells force a fall back to bilinear; the 2x2
			// case either finishes or returns -1.
			while (true)
			{
				switch (interp)
				{
				case PE_VTM_INTERP_BILINEAR:
				case PE_VTM_INTERP_NAT_SPLINE:
					point_x = (int)left;
					point_y = (int)top;
					// A point exactly on the last column or row is moved in by one so the 2x2
					// window stays inside the grid.
					if (point_x == hdr.ncols - 1)
					{
						/* if on the right edge, move left one */
						point_x--;
					}
					if (point_y == hdr.nrows - 1)
					{
						/* if on the bottom edge, move up one */
						point_y--;
					}
					grid_size = PE_VTM_GRID_2X2;
					// pad is the span of the window in cells, and dx and dy are divided by it so
					// they map onto the polynomial's range.
					pad = 1;
					grid_size_sq = 4;
					break;
				case PE_VTM_INTERP_BIQUADRATIC:
					point_x = (int)left - 1;
					point_y = (int)top - 1;
					if (point_x == -1)
					{
						/* if on the left edge, stay */
						point_x = 0;
					}
					else if (point_x == hdr.ncols - 1)
					{
						/* if on the right edge, move left two */
						point_x = hdr.ncols - 3;
					}
					else if (point_x == hdr.ncols - 2)
					{
						/* if next to the right edge, move left one */
						point_x = hdr.ncols - 3;
					}
					if (point_y == -1)
					{
						/* if on the top edge, stay */
						point_y = 0;
					}
					else if (point_y == hdr.nrows - 1)
					{
						/* if on the bottom edge, move up two */
						point_y = hdr.nrows - 3;
					}
					else if (point_y == hdr.nrows - 2)
					{
						/* or if next to the bottom edge, move up one */
						point_y = hdr.nrows - 3;
					}
					grid_size = PE_VTM_GRID_3X3;
					pad = 2;
					grid_size_sq = 9;
					break;
				case PE_VTM_INTERP_BICUBIC:
					point_x = (int)left - 1;
					point_y = (int)top - 1;
					if (point_x == -1)
					{
						/* if on the left edge, stay */
						point_x = 0;
					}
					else if (point_x == hdr.ncols - 2)
					{
						/* if on the 2 from last right edge, move left two */
						point_x = hdr.ncols - 4;
					}
					else if (point_x == hdr.ncols - 3)
					{
						/* if on the 3 from last right edge, move left one */
						point_x = hdr.ncols - 4;
					}
					if (point_y == -1)
					{
						/* if on the top edge, stay */
						point_y = 0;
					}
					else if (point_y == hdr.nrows - 2)
					{
						/* if on the 2 from last bottom edge, move up two */
						point_y = hdr.nrows - 4;
					}
					else if (point_y == hdr.nrows - 3)
					{
						/* if on the 3 from last bottom edge, move up one */
						point_y = hdr.nrows - 4;
					}
					grid_size = PE_VTM_GRID_4X4;
					pad = 3;
					grid_size_sq = 16;
					break;
				default:
					return -1;
				}
				// Fails when the heights for the window can't be read.
				if (hdr.std_heights(grid_size, point_x, point_y, grid) != 0)
				{
					return -1;
				}
				// When the loop ends with i == grid_size_sq, no cell in the window is empty.
				for (i = 0; i < grid_size_sq; i++)
				{
					/* if all heights are defined we're done */
					if (grid[(i)] == hdr.empty)
					{
						break;
					}
				}
				/* unless all heights are defined fall back to bi-linear */
				if (i == grid_size_sq)
				{
					break;
				}
				/* if not, try a lower order method */
				switch (grid_size)
				{
				case PE_VTM_GRID_2X2:
					/* linear doesn't work - don't interpolate */
					return -1;
				case PE_VTM_GRID_3X3:
					interp = PE_VTM_INTERP_BILINEAR;
					break;
				case PE_VTM_GRID_4X4:
					interp = PE_VTM_INTERP_BILINEAR;
					break;
				}
			}
			// Divides the offset from the window's first node by the window span.
			dx = (float)((left - point_x) / pad);
			dy = (float)((top - point_y) / pad);
			sep.val = interpolate(interp, dx, dy, grid);
			return 0;
		}

		/* standard transform function
		performs geoid height interpolation from standard grid
		returns the number of points that were shifted */
		internal static int std_transform(
		PeVtmHdr hdr,
		int interp, /* PeVtm interpolation method */
		double unit_factor,
		double longitude,
		double axis1_direction,
		double axis2_direction,
		int transform_direction,
		int n,
		double[,] coord,
		double[] h
		)
		{
			int dir = 1;
			// With mode DISTANCE_ABOVE the sign of the separation is flipped, and the code then
			// goes on as if the mode were DISTANCE_TO_ADD. Any other mode shifts nothing and
			// returns 0.
			switch (hdr.mode)
			{
			case PE_VTM_DISTANCE_ABOVE:
				dir = -dir;
				goto case PE_VTM_DISTANCE_TO_ADD;
			case PE_VTM_DISTANCE_TO_ADD:
				{
					/* interpolate sep using array of points */
					double m;
					double lat1;
					int i;
					int nothing_needed = 0;

					double lo = PeMacros.PE_DEG_TO_RAD(hdr.cm);
					double lon0_rad = PeMacros.PE_DEG_TO_RAD(longitude);

					for (i = 0; i < n; i++)
					{
						{
							double lat, lon;
							PeDouble sep;
							int rc;
							// The coordinates are in the caller's angular unit; unit_factor turns
							// them into radians.
							lon = coord[i, 0] * unit_factor;
							lat = coord[i, 1] * unit_factor;

							/* translate delta longitude to software's prime meridian */
							if (lon0_rad != 0.0)
							{
								lon = PeMath.delta_center(lon, lon0_rad);
							}

							/* translate delta longitude to center of validation region */
							lon = PeMath.delta_center(lon, lo);

							m = PeMacros.PE_RAD_TO_DEG(lon);
							lat1 = PeMacros.PE_RAD_TO_DEG(lat);

							/* see if the projection point is right on the boundary */
							if (PeMacros.PE_EQ(m, hdr.lonmin))
							{
								m = hdr.lonmin;
							}
							else if (PeMacros.PE_EQ(m, hdr.lonmax))
							{
								m = hdr.lonmax;
							}
							if (PeMacros.PE_EQ(lat1, hdr.latmin))
							{
								lat1 = hdr.latmin;
							}
							else if (PeMacros.PE_EQ(lat1, hdr.latmax))
							{
								lat1 = hdr.latmax;
							}

							/* if projection point is not outside the grid */
							if (m >= hdr.lonmin && m <= hdr.lonmax && lat1 >= hdr.latmin && lat1 <= hdr.latmax)
							{
								sep = new PeDouble();
								rc = std_interpolate(hdr, interp, m, lat1, sep);
								if (rc == 0)
								{
									switch (transform_direction)
									{
									case 0:
										// Inverse removes the separation that forward added, and
										// the two axis factors are applied in the opposite order.
										h[i] = (h[i] * axis1_direction + (sep.val * dir)) * axis2_direction;
										break;
									case 1:
										h[i] = (h[i] * axis2_direction - (sep.val * dir)) * axis1_direction;
										break;
									}
									nothing_needed++;
								}
							}
						}
					}
					return nothing_needed;
				}
			}
			return 0;
		}
	}
}
