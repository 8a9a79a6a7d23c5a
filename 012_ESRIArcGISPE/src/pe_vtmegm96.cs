/*
 * Vertical transformation that moves heights by EGM96 geoid separations read from a grid. The grid
 * header comes either from constants arrays or from an open dataset file. For each point,
 * egm_transform converts the coordinates to degrees and egm_interpolate picks a cell. That cell is
 * coarsened by skips from getDelta, its four corner heights are read, and the result is
 * interpolated. forward adds the signed separation and inverse subtracts it, changing only the h
 * array.
 */
using System.IO;

namespace ESRI.ArcGIS.PE
{
	class PeVtmEGM96_VG_Tbl
	{
		/// <summary>
		/// Grid spacings in degrees that getDelta turns into column and row skips.
		/// </summary>
		const double PE_VTM_EGM_02_DEGREE = (2.0);
		const double PE_VTM_EGM_01_DEGREE = (1.0);
		const double PE_VTM_EGM_30_MINUTE = (0.5);
		const double PE_VTM_EGM_15_MINUTE = (0.25);

		/// <summary>
		/// Each row is a half-open box: latitude from column 0 up to (not including) column 1, and
		/// longitude from column 2 up to (not including) column 3, in degrees on 0 to 360. Inside a
		/// box, getDelta uses the finer 0.5° spacing.
		/// </summary>
		static double[,] tbl = { {74.5,75.5,273.5,280.0},
			{66.5,67.5,293.5,295.0},{62.5,64.0,133.0,136.5},
			{60.5,61.5,208.5,210.0},{60.5,61.0,219.0,220.5},
			{51.0,53.0,172.0,174.5},{52.0,53.0,192.5,194.0},
			{51.0,52.0,188.5,191.0},{50.0,52.0,178.0,182.5},
			{43.0,46.0,148.0,153.5},{43.0,45.0,84.0, 89.5},
			{40.0,41.0,70.5, 72.0},{36.5,37.0,78.5, 79.0},
			{36.0,37.0,348.0,349.5},{35.0,36.0,171.0,172.5},
			{34.0,35.0,140.5,142.0},{29.5,31.0,78.5, 81.0},
			{28.5,30.0,81.5, 83.0},{26.5,30.0,142.0,143.5},
			{26.0,29.0,91.5, 96.0},{27.5,29.0,84.0, 86.5},
			{28.0,29.0,342.5,344.0},{26.5,28.0,88.5, 90.0},
			{25.0,26.0,189.0,190.5},{23.0,24.0,195.0,196.5},
			{21.0,21.5,204.0,204.5},{20.0,21.0,283.5,288.0},
			{18.5,20.5,204.0,205.5},{18.0,20.0,291.0,296.5},
			{17.0,18.0,298.0,299.5},{15.0,16.0,122.0,123.5},
			{12.0,14.0,144.5,147.0},{11.0,12.0,141.5,144.0},
			{ 9.5,11.5,125.0,127.5},{10.0,11.0,286.0,287.5},
			{ 6.0, 9.5,287.0,289.5},{ 5.0, 7.0,124.0,128.5},
			{-1.0, 1.0,125.0,128.5},{-3.0,-1.5,281.0,282.5},
			{-7.0,-5.0,150.5,155.0},{-8.0,-7.0,107.0,108.5},
			{-9.0,-7.0,147.0,149.5},{-11.0,-10.0,161.5,163.0},
			{-14.5,-13.5,166.0,167.5},{-18.5,-17.0,186.5,188.0},
			{-20.5,-20.0,168.0,169.5},{-23.0,-20.0,184.5,187.0},
			{-27.0,-24.0,288.0,290.5},{-53.0,-52.0,312.0,313.5},
			{-56.0,-55.0,333.0,334.5},{-61.5,-60.0,312.5,317.0},
			{-61.5,-60.5,300.5,303.0},{-73.0,-72.0,24.5, 26.0}};

		/// <summary>
		/// Returns true at the first box that holds the point, and false if none does.
		/// </summary>
		static bool inTable(double lat,double lon)
		{
			int i;

			for (i=0;i<tbl.GetLength(0);i++) 
			{
				if (lat >= tbl[i,0] && lat < tbl[i,1] &&
					lon >= tbl[i,2] && lon < tbl[i,3])
					return true;
			}
			return false;
		}

		static internal void getDelta(PeVtmHdr hdr,double lam,double phi,PeInteger xskip,PeInteger yskip)
		{
			// Any grid other than the full global 0.25° grid gets a single 0.25° step. For
			// example, a delta of 0.125 gives (int)(2 + 0.5) = 2.
			if (hdr.latmin != -90 || hdr.latmax != 90 || hdr.lonmin != 0 || hdr.lonmax != 360 ||
				hdr.delta_lat != PE_VTM_EGM_15_MINUTE || hdr.delta_lon != PE_VTM_EGM_15_MINUTE)
			{
				xskip.val = (int) (PE_VTM_EGM_15_MINUTE/hdr.delta_lon+0.5);
				yskip.val = (int) (PE_VTM_EGM_15_MINUTE/hdr.delta_lat+0.5);
				return;
			}
			// On the global 0.25° grid, the skip depends on location: 2 inside a table box, 4
			// between −60 and 60 latitude, and 8 elsewhere. For example, 2.0/0.25 + 0.5 = 8.5
			// truncates to 8.
			if (inTable(phi,lam))
			{
				xskip.val = (int) (PE_VTM_EGM_30_MINUTE/hdr.delta_lon+0.5);
				yskip.val = (int) (PE_VTM_EGM_30_MINUTE/hdr.delta_lat+0.5);
				return;
			}
			if (phi >= -60.0 && phi < 60)
			{
				xskip.val = (int) (PE_VTM_EGM_01_DEGREE/hdr.delta_lon+0.5);
				yskip.val = (int) (PE_VTM_EGM_01_DEGREE/hdr.delta_lat+0.5);
				return;
			}
			xskip.val = (int) (PE_VTM_EGM_02_DEGREE/hdr.delta_lon+0.5);
			yskip.val = (int) (PE_VTM_EGM_02_DEGREE/hdr.delta_lat+0.5);
		}
	}
	class PeVtmEGM96NaturalSpline
	{
		const int FLOAT_FIELD_SIZE = 4;

		/*
		** Input:
		**    hdr -- transform header
		**    icol,irow -- upper left, or southwest corner of grid
		**        (zero-indexed column zero is west, row zero is north)
		**        (with decimal degree lats and lons, south and west)
		**    xskip,yskip -- portion of grid increment to use each iteration
		** Output:
		**    heights -- the four grid data points convoluted from the grid
		**        having grid increment 0.25 with the specified skip.
		**        (in the EGM96 cases, the data is adjusted for a periodic 
		**        (longitude wraparound) grid of data
		**
		**     +--------+   Grid spaced .25 by .25 degrees in lat/lon.
		**     | 1      |   The specified quad is at (icol,irow) to (icol+1,irow+1).
		**     |  .     |   heights[0]@(col,row),heights[1]@(col+1,row),
		**     |  .     |   heights[2]@(col,row+1),heights[3]@(col+1,row+1)
		**     |      2 |   1 and 2 are skipped and only the portion is returned.
		**     +--------+
		*/
		static int offset(PeVtmHdr hdr,int c,int r)
		{
			// Row r counts up from latmin, but the file stores rows in reverse order. For example,
			// with nrows 721, r = 720 is the first record after hdrlen.
			return hdr.hdrlen + hdr.reclen*(hdr.nrows-r-1) + c*FLOAT_FIELD_SIZE;
		}

		static int egm_heights_from_file(PeVtmHdr hdr,int icol,int irow,int xskip,int yskip,float[] heights)
		{
			int c0,c1,r0,r1;

			c0 = icol;
			// The east column wraps modulo ncols for longitude wraparound. The north row falls
			// back to irow when irow+yskip passes the last row.
			c1 = (icol+xskip)%(hdr.ncols);
			r0 = irow;
			r1 = (irow+yskip) < hdr.nrows ? (irow+yskip) : irow;

			try
			{
				hdr.fs.Seek(offset(hdr,c0,r0),SeekOrigin.Begin);
				heights[0] = hdr.rfp.ReadSingle();
				hdr.fs.Seek(offset(hdr,c1,r0),SeekOrigin.Begin);
				heights[1] = hdr.rfp.ReadSingle();
				hdr.fs.Seek(offset(hdr,c0,r1),SeekOrigin.Begin);
				heights[2] = hdr.rfp.ReadSingle();
				hdr.fs.Seek(offset(hdr,c1,r1),SeekOrigin.Begin);
				heights[3] = hdr.rfp.ReadSingle();
			}
			catch (System.IO.IOException)
			{
				// A failed seek or a short read ends with −1. EndOfStreamException is an
				// IOException, so it is caught here too.
				return -1;
			}

			// The file's byte order is marked by qbyteflip, which decides whether the four floats
			// are swapped.
			if (hdr.qbyteflip)
				PeSwap.pe_swap4_flt(heights,FLOAT_FIELD_SIZE);
			return 0;
		}

		static int egm_heights_from_data(PeVtmHdr hdr,int icol,int irow,int xskip,int yskip,float[] heights)
		{
			int c0,c1,r0,r1;

			c0 = icol;
			c1 = (icol+xskip)%(hdr.ncols);
			r0 = irow;
			r1 = (irow+yskip) < hdr.nrows ? (irow+yskip) : irow;

			// The in-memory fvals are row-major, indexed by r directly with no reversal, unlike
			// the file layout.
			heights[0] = hdr.fvals[hdr.ncols * irow + icol];
			heights[1] = hdr.fvals[hdr.ncols * irow + c1];
			heights[2] = hdr.fvals[hdr.ncols * r1 + icol];
			heights[3] = hdr.fvals[hdr.ncols * r1 + c1];

			return 0;
		}

		static int egm_heights(PeVtmHdr hdr,int icol,int irow,int xskip,int yskip,float[] hgts)
		{
			// An open file takes precedence; otherwise the values loaded into fvals are used.
			if (hdr.isOpen())
			{
				return egm_heights_from_file(hdr,icol,irow,xskip,yskip,hgts);
			}
			else
			{
				return egm_heights_from_data(hdr,icol,irow,xskip,yskip,hgts);
			}
		}

		static int egm_interpolate(PeVtmHdr hdr,int interp,double lam_degrees,double phi_degrees,PeDouble sep)
		{
			double alfa,beta,alfa_rem,beta_rem;
			PeInteger xskip= new PeInteger();
			PeInteger yskip= new PeInteger();
			int icol,irow;
			float[] hgts = new float[FLOAT_FIELD_SIZE];

			PeVtmEGM96_VG_Tbl.getDelta(hdr,lam_degrees,phi_degrees,xskip,yskip);
			// alfa and beta are fractional grid indices measured from the south-west corner.
			alfa = (lam_degrees-hdr.lonmin)/hdr.delta_lon;
			beta = (phi_degrees-hdr.latmin)/hdr.delta_lat;
			// The cast applies to alfa before the division, so icol is floored to a multiple of
			// the skip. For example, lam 10.3 with delta 0.25 and skip 4 gives alfa 41.2, icol 40
			// and alfa_rem 0.3.
			icol = ((int) alfa/xskip.val)*xskip.val;
			irow = ((int) beta/yskip.val)*yskip.val;
			alfa_rem = (alfa-(double)icol)/(double)xskip.val;
			beta_rem = (beta-(double)irow)/(double)yskip.val;

			if (egm_heights(hdr,icol,irow,xskip.val,yskip.val,hgts) != 0)
			{
				return -1;
			}
	
			// The remainders lie in [0,1) across the coarsened cell, and the interpolated value
			// goes into sep.
			sep.val = PeVtm.interpolate(interp,alfa_rem,beta_rem,hgts);
			return 0;
		}

		static int egm_transform(PeVtmHdr hdr,int interp,double unit_factor,double longitude,double axis1_direction,double axis2_direction,int transform_direction,int n,double[,] coord,double[] h)
		{
			double cm = PeMacros.PE_DEG_TO_RAD(hdr.cm);
			double lon = PeMacros.PE_DEG_TO_RAD(longitude);
			double direction = 1.0;  //	Sep direction is positive upward.
			PeDouble sep = new PeDouble();
			int i;
			int count = 0;
			int rc;
			double x,y,lam,phi;

			// Mode 1 reverses the sign of the separation and mode 2 keeps it. Any other mode
			// leaves h untouched and returns 0.
			switch (hdr.mode)
			{
			case 1:
				direction = -direction;
				break;
			case 2:
				break;
			default:
				return 0;
			}
			for (i=0;i<n;i++)
			{
				// Scaled by unit_factor, the coordinates become radians. Longitude is recentred on
				// the given longitude and then on the header's central meridian before conversion
				// to degrees.
				x = coord[i,0] * unit_factor;
				y = coord[i,1] * unit_factor;
				//	Add CM and remove it
				if (lon != 0.0)
				{
					//	Don't move to the center coordinates if the CM is zero.
					x = PeMath.delta_center(x,lon);
				}
				x = PeMath.delta_center(x,cm);
				lam = PeMacros.PE_RAD_TO_DEG(x);
				phi = PeMacros.PE_RAD_TO_DEG(y);
				//	To avoid miss because of floating point problems
				if (PeMacros.PE_EQ(lam,hdr.lonmin)) lam = hdr.lonmin;
				else if (PeMacros.PE_EQ(lam,hdr.lonmax)) lam = hdr.lonmax;
				if (PeMacros.PE_EQ(phi,hdr.latmin)) phi = hdr.latmin;
				else if (PeMacros.PE_EQ(phi,hdr.latmax)) phi = hdr.latmax;
				//	If outside range of grid, don't transform.
				if (lam >= hdr.lonmin && lam <= hdr.lonmax &&
					phi >= hdr.latmin && phi <= hdr.latmax)
				{
					// Points outside the grid, or whose read fails, keep their h and are not
					// counted.
					rc = egm_interpolate(hdr,interp,lam,phi,sep);
					if (rc == 0)
					{
						switch (transform_direction)
						{
						case 0:
							//  - (N - zeta) --> - (h+N) --> - a --> h
							h[i] = (h[i]*axis1_direction + sep.val*direction)*axis2_direction;
							break;
						case 1:
							//  + (h+N) --> + a --> h
							h[i] = (h[i]*axis2_direction - sep.val*direction)*axis1_direction;
							break;
						}
						count++;
					}
				}
			}
			return count;
		}

		static int transform(double[] sph,double unit_factor,double longitude,double axis1_direction,double axis2_direction,double[] parm,string dataset_name,int[] iconst,float[] fconst,double[] dconst,int transform_direction,int interp,int n,double[,] coord,double[] h)
		{
			PeVtmHdr hdr = new PeVtmHdr();
			int count = 0;
			int rc;

			// Constants are used only when all three arrays are supplied. Otherwise the dataset
			// file is opened, read, used and closed here, and a failed step returns 0.
			if (iconst != null && fconst != null && dconst != null)
			{
				rc = hdr.from_data(iconst,fconst,dconst);
				if (rc == 0)
				{
					count = egm_transform(hdr,interp,unit_factor,longitude,axis1_direction,axis2_direction,transform_direction,n,coord,h);
				}
			}
			else
			{
				rc = PeVtmEGM96Hdr.file_open(hdr,dataset_name);
				if (rc == 0)
				{
					rc = PeVtmEGM96Hdr.from_file(hdr,0);
					if (rc == 0)
					{
						count = egm_transform(hdr,interp,unit_factor,longitude,axis1_direction,axis2_direction,transform_direction,n,coord,h);
					}
					hdr.close();
				}
			}
			return count;
		}

		static internal int forward(double[] sph,double unit_factor,double longitude,double axis1_direction,double axis2_direction,double[] parm,string dataset_name,int[] iconst,float[] fconst,double[] dconst,int n,double[,] coord,double[] h)
		{
			// Uses transform direction 0, which adds the separation, with interpolation method 2.
			return transform(sph,unit_factor,longitude,axis1_direction,axis2_direction,parm,dataset_name,iconst,fconst,dconst,0,2,n,coord,h);
		}

		static internal int inverse(double[] sph,double unit_factor,double longitude,double axis1_direction,double axis2_direction,double[] parm,string dataset_name,int[] iconst,float[] fconst,double[] dconst,int n,double[,] coord,double[] h)
		{
			// Uses transform direction 1, which subtracts the separation, with the same
			// interpolation method 2.
			return transform(sph,unit_factor,longitude,axis1_direction,axis2_direction,parm,dataset_name,iconst,fconst,dconst,1,2,n,coord,h);
		}

		/// <summary>
		/// Loads the standard constants from the dataset file and closes it. The result is null if
		/// the open or the read fails.
		/// </summary>
		internal static PeConstants constants(string dataset_name)
		{
			PeConstants cnsts = null;
			PeVtmHdr hdr = new PeVtmHdr();

			if (hdr != null)
			{
				if (PeVtmEGM96Hdr.file_open(hdr,dataset_name) == 0)
				{
					if (PeVtmEGM96Hdr.from_file(hdr,0) == 0)
					{
						cnsts = hdr.std_load_constants();
					}
					hdr.close();
				}
			}
			return cnsts;
		}

		internal static int defaults(PeParameter[] parms)
		{
			// Sets a single default parameter and reports one parameter set.
			parms[15] = PeParmList.getParameter(100047);
			return 1;
		}

		/// <summary>
		/// Registers forward, inverse, constants and defaults under the method name
		/// EGM96_Natural_Spline.
		/// </summary>
		static internal PeVTMethListEntry vector = new PeVTMethListEntry(129761,"ESRI","10.1.0",	"EGM96_Natural_Spline",
			new PeVTMethodFunction(forward), 
			new PeVTMethodFunction(inverse), 
			new PeVTConstFunction(constants), 
			new PeVTDefaultsFunction(defaults)); 
	}
}
