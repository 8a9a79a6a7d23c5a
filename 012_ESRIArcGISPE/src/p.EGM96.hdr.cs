/*
 * Finds an EGM96 grid file and reads its header into a PeVtmHdr. file_open turns the dataset name
 * into a path under the vertical data area and opens it. from_file then reads six floats from that
 * reader, corrects the byte order when needed, and sets the extent, spacing, and row and column
 * counts, after default_hdr has reset the other fields.
 */
using System.IO;
namespace ESRI.ArcGIS.PE
{
	class PeVtmEGM96Hdr
	{
		internal const int FLOAT_FIELD_SIZE = 8;
		internal const int EGM96_HDR_SIZE = 48;
		internal const string EGM96_SUBDIR = "egm";
		internal const string EGM96_EXT = "grd";

		internal static int file_open(PeVtmHdr hdr, string dataset_name)
		{
			// A null or empty name returns -1 before any path lookup.
			if (dataset_name == null || dataset_name.Length == 0)
			{
				return -1;
			}
			string name = PeDataHome.getPath("vertical", EGM96_SUBDIR, dataset_name, EGM96_EXT);
			if (name == null)
			{
				return -1;
			}
			return hdr.open(name);
		}

		internal static int from_file(PeVtmHdr hdr, int type)
		{
			float latmin, latmax, lonmin, lonmax, delta_lat, delta_lon;
			try
			{
				latmin = hdr.rfp.ReadSingle();
				latmax = hdr.rfp.ReadSingle();
				lonmin = hdr.rfp.ReadSingle();
				lonmax = hdr.rfp.ReadSingle();
				delta_lat = hdr.rfp.ReadSingle();
				delta_lon = hdr.rfp.ReadSingle();
			}
			catch (System.IO.IOException)
			{
				return -1;
			}
			bool qbyteflip = false;
			// A spacing larger than 1e20 or smaller than 1e-20 in magnitude is taken as read in
			// the wrong byte order, so all six values are swapped.
			if (PeMacros.PE_ABS(delta_lat) > 1e+20 || PeMacros.PE_ABS(delta_lat) < 0.00000000000000000001)
			{
				qbyteflip = true;
				latmin = PeSwap.pe_swap4_flt(latmin);
				latmax = PeSwap.pe_swap4_flt(latmax);
				lonmin = PeSwap.pe_swap4_flt(lonmin);
				lonmax = PeSwap.pe_swap4_flt(lonmax);
				delta_lat = PeSwap.pe_swap4_flt(delta_lat);
				delta_lon = PeSwap.pe_swap4_flt(delta_lon);
			}
			default_hdr(hdr, 0);
			hdr.latmin = latmin;
			hdr.latmax = latmax;
			hdr.lonmin = lonmin;
			hdr.lonmax = lonmax;
			hdr.delta_lat = delta_lat;
			hdr.delta_lon = delta_lon;
			hdr.cm = (lonmax + lonmin) / 2.0;
			// The counts are rounded and include both edges: latmin -90, latmax 90 and delta 0.25
			// give 720.5, which is truncated to 720, plus 1, so 721 rows.
			hdr.nrows = ((int)((latmax - latmin) / delta_lat + 0.5)) + 1;
			hdr.ncols = ((int)((lonmax - lonmin) / delta_lon + 0.5)) + 1;
			// Each row record is ncols values of FLOAT_FIELD_SIZE bytes each.
			hdr.reclen = hdr.ncols * FLOAT_FIELD_SIZE;
			hdr.qbyteflip = qbyteflip;
			return 0;
		}
		internal static void default_hdr(PeVtmHdr hdr, int type)
		{
			if (hdr != null)
			{
				hdr.pathname = "";
				hdr.info = "EGM96";
				hdr.fvals = null;
				hdr.ncols = 0;
				hdr.nrows = 0;
				hdr.hdrlen = EGM96_HDR_SIZE;
				hdr.reclen = 0;
				hdr.qbyteflip = false;
				hdr.is_std = false;
				hdr.l_pad = 0;
				hdr.r_pad = 0;
				hdr.file_type = type;
				hdr.lat_dir = PeVtm.PE_VTM_LATITUDE_N_TO_S;
				hdr.mode = 1;
				hdr.version = 0;
				hdr.reserved = 0;
				hdr.lonmin = 0.0;
				hdr.lonmax = 0.0;
				hdr.latmin = 0.0;
				hdr.latmax = 0.0;
				hdr.delta_lon = 0.0;
				hdr.delta_lat = 0.0;
				hdr.scale = 1.0;
				hdr.cm = 0.0;
				hdr.empty = 9999.0;
			}
		}
	}
}
