/* pe_vtm_EGM84 */
using System;
namespace ESRI.ArcGIS.PE {
internal class PeVtmEGM84Hdr
	{
	internal const int FLOAT_FIELD_SIZE = 4;
	internal const int EGM84_HDR_SIZE = 0;
	internal const string EGM84_SUBDIR = "egm";
	internal const string EGM84_EXT = "grd";
	internal double latmin, lonmin, delta_lat, delta_lon;
	/* following fields are used for regularly gridded data */
	internal int nrows, ncols;		/* grid size */
	internal int kind;				/* =0 EGM84, =1 EGM96 */
	
	internal static int file_open(PeVtmHdr hdr, String dataset_name)
		{
		String pathname = null;
		if (dataset_name == null)
			{
			/* dataset_name is required */
			return(-1);
			}
		if (dataset_name.Length == 0)
			{
			/* dataset_name is required */
			return(-1);
			}
		// The grid file is looked up by dataset name under the vertical data area, in subdirectory
		// egm with extension grd. A missing name or an unresolved path returns -1.
		pathname = PeDataHome.getPath("vertical", EGM84_SUBDIR, dataset_name, EGM84_EXT);
		if (pathname == null)
			{
			return(-1);
			}
		return(hdr.open(pathname));
		}

	internal static int from_file(PeVtmHdr hdr, int type)
		{
		// No header is read from the file: every value comes from default_hdr, and this always
		// reports success.
		default_hdr(hdr, type);
		return(0);
		}
	
	internal static void default_hdr(PeVtmHdr hdr, int type)
		{
		if (hdr != null)
			{
			hdr.pathname = "";
			hdr.info = "EGM84";
			hdr.fvals = null;
			hdr.lonmin = 0.0;
			hdr.lonmax = 360.0;
			hdr.latmin = -90.0;
			hdr.latmax = 90.0;
			hdr.delta_lon = 10.0;
			hdr.delta_lat = 10.0;
			hdr.scale = 1.0;
			hdr.cm = (hdr.lonmax + hdr.lonmin) / 2.0;
			hdr.empty = 9999.0;
			// A 10° grid over longitudes 0 to 360 and latitudes -90 to 90 gives ncols = 360/10 + 1
			// = 37 and nrows = 180/10 + 1 = 19. Each row is 37·4 = 148 bytes, with no header
			// before the first row.
			hdr.ncols = (int)((hdr.lonmax - hdr.lonmin)/hdr.delta_lat + 0.5) + 1;
			hdr.nrows = (int)((hdr.latmax - hdr.latmin)/hdr.delta_lat + 0.5) + 1;
			hdr.hdrlen = EGM84_HDR_SIZE;
			hdr.reclen = hdr.ncols * FLOAT_FIELD_SIZE;
			hdr.qbyteflip = false;
			hdr.is_std = false;
			hdr.l_pad = 0;
			hdr.r_pad = 0;
			hdr.file_type = type;
			hdr.lat_dir = 2/* Haggis.LatDir.SOUTH */;
			hdr.mode = 1/*IoMode.READ_MODE*/;
			hdr.version = 0;
			hdr.reserved = 0;
			}
		}
	}
}
