/*
 * Reads the header of a vertical grid file into a PeVtmHdr; the file is found through PeDataHome
 * under "vertical" and the "vertcon" subdirectory. file_open resolves the dataset name and opens
 * it on the header, and from_file must follow. from_file reads from hdr.rfp a 64-byte text field,
 * three integers and four floats, swapping their byte order when the mode field does not read as
 * 1. It then resets the header to defaults, fills in the grid size, extents and record length, and
 * returns 0, or -1 on an I/O error.
 */
using System.IO;

namespace ESRI.ArcGIS.PE
{
    internal class PeVtmVERTCONHdr
    {
        private static int FLOAT_FIELD_SIZE = 4;
        private static int INT_FIELD_SIZE = 4;
        private static int VERTCON_HDR_SIZE = FLOAT_FIELD_SIZE * 24;
        private static string VERTCON_SUBDIR = "vertcon";
        private static string VERTCON_EXT = null;

        internal static int file_open(PeVtmHdr hdr, string dataset_name)
        {
            if (string.IsNullOrEmpty(dataset_name))
                return -1;
            string path = PeDataHome.getPath("vertical", VERTCON_SUBDIR, dataset_name, (string)null);
            if (path == null)
                return -1;
            else
                return hdr.open(path);
        }

        internal static int from_file(PeVtmHdr hdr, int type)
        {
            byte[] infoBytes = new byte[FLOAT_FIELD_SIZE * 16];
            char[] infoChars = new char[FLOAT_FIELD_SIZE * 16];
            bool byteFlip = false;
            try
            {
                hdr.rfp.Read(infoBytes, 0, FLOAT_FIELD_SIZE * 16);
                int ncols = hdr.rfp.ReadInt32();
                int nrows = hdr.rfp.ReadInt32();
                int mode = hdr.rfp.ReadInt32();
                float lonmin = hdr.rfp.ReadSingle();
                float delta_lon = hdr.rfp.ReadSingle();
                float latmin = hdr.rfp.ReadSingle();
                float delta_lat = hdr.rfp.ReadSingle();
                // Only 1 counts as native byte order and any other value swaps the values read;
                // mode itself is not kept, since default_hdr sets hdr.mode to 2.
                if (mode != 1)
                {
                    byteFlip = true;
                    ncols = PeSwap.pe_swap4_int(ncols);
                    nrows = PeSwap.pe_swap4_int(nrows);
                    lonmin = PeSwap.pe_swap4_flt(lonmin);
                    delta_lon = PeSwap.pe_swap4_flt(delta_lon);
                    latmin = PeSwap.pe_swap4_flt(latmin);
                    delta_lat = PeSwap.pe_swap4_flt(delta_lat);
                }                
                int i;
                // Skips (ncols + 1) * 4 - 96 bytes: with ncols 100 that is 308 bytes, and with
                // ncols 23 or fewer the count is not positive, so nothing is skipped.
                for (i = (ncols + 1) * FLOAT_FIELD_SIZE - PeVtmVERTCONHdr.VERTCON_HDR_SIZE; i > 0; --i)
                    hdr.rfp.ReadByte();
                // Must run before the assignments below, which it would otherwise wipe out; info
                // stays "vertcon" unless the text field is non-empty.
                PeVtmVERTCONHdr.default_hdr(hdr, type);
                int infoLength = 0;
                // The text runs up to the first zero byte or to 64 bytes, with each byte widened
                // to one char.
                for (i = 0; i < infoBytes.Length && infoBytes[i] != 0; ++i)
                {
                    infoChars[i] = (char)infoBytes[i];
                    ++infoLength;
                }
                if (infoLength > 0)
                    hdr.info = new string(infoChars, 0, infoLength);
                hdr.ncols = ncols;
                hdr.nrows = nrows;
                // One record holds ncols + 1 floats, so with ncols 461 both lengths are 1848
                // bytes.
                hdr.hdrlen = hdr.reclen = (ncols + 1) * FLOAT_FIELD_SIZE;
                hdr.qbyteflip = byteFlip;
                hdr.lonmin = (double)lonmin;
                // Computed in single precision before widening: lonmin -131, delta 0.25 and ncols
                // 5 give lonmax -130, and cm then becomes -130.5.
                hdr.lonmax = lonmin + delta_lon * (ncols - 1);
                hdr.delta_lon = (double)delta_lon;
                hdr.latmin = (double)latmin;
                hdr.latmax = latmin + delta_lat * (nrows - 1);
                hdr.delta_lat = (double)delta_lat;
                hdr.cm = (hdr.lonmax + hdr.lonmin) / 2.0;
                return 0;
            }
            catch (IOException)
            {
                // A short file also ends here, since EndOfStreamException derives from
                // IOException; other exceptions propagate to the caller.
                return -1;
            }
        }

        internal static void default_hdr(PeVtmHdr hdr, int type)
        {
            if (hdr == null)
                return;
            hdr.pathname = "";
            hdr.info = VERTCON_SUBDIR;
            hdr.fvals = null;
            hdr.ncols = 0;
            hdr.nrows = 0;
            hdr.hdrlen = PeVtmVERTCONHdr.VERTCON_HDR_SIZE;
            hdr.reclen = 0;
            hdr.qbyteflip = false;
            hdr.is_std = false;
            hdr.l_pad = FLOAT_FIELD_SIZE;
            hdr.r_pad = 0;
            hdr.file_type = type;
            hdr.lat_dir = 1;
            hdr.mode = 2;
            hdr.version = 0;
            hdr.reserved = 0;
            hdr.lonmin = 0.0;
            hdr.lonmax = 0.0;
            hdr.latmin = 0.0;
            hdr.latmax = 0.0;
            hdr.delta_lon = 0.0;
            hdr.delta_lat = 0.0;
            hdr.scale = 1000.0;
            hdr.cm = 0.0;
            hdr.empty = 9999.0;
        }
    }
}
