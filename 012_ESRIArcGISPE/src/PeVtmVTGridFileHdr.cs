/*
 * Mirrors the header of a vertical grid file and translates it to and from the shared PeVtmHdr
 * form. fromInternalHdr fills these fields from a PeVtmHdr and stamps the validity and order
 * markers. toInternalHdr copies them back out and derives the flip flag from the order marker.
 * is_valid and hdr_needs_flipping test those two markers.
 */
namespace ESRI.ArcGIS.PE
{
    using System.IO;
    
    internal class PeVtmVTGridFileHdr
    {
        /// <summary>
        /// Validity marker: is_valid accepts only 0x11235813, the value fromInternalHdr writes.
        /// </summary>
        private int magic;
        /// <summary>
        /// Order marker, written as 1. A header holding any other value needs flipping.
        /// </summary>
        private int one;
        private int version;
        private int reserved;
        private string info;
        private int ncols;
        private int nrows;
        /// <summary>
        /// fromInternalHdr sets this to 0 instead of copying it from the PeVtmHdr.
        /// </summary>
        private int hdrlen;
        private int reclen;
        private int file_type;
        private int lat_dir;
        private int mode;
        private double lonmin;
        private double lonmax;
        private double latmin;
        private double latmax;
        private double delta_lon;
        private double delta_lat;
        private double scale;
        private double cm;
        private double empty;
        
        /// <summary>
        /// Every number starts at zero and info empty, so is_valid is false until the marker is
        /// set.
        /// </summary>
        private PeVtmVTGridFileHdr()
        {
            this.magic = 0;
            this.one = 0;
            this.version = 0;
            this.reserved = 0;
            this.info = "";
            this.ncols = 0;
            this.nrows = 0;
            this.hdrlen = 0;
            this.reclen = 0;
            this.file_type = 0;
            this.lat_dir = 0;
            this.mode = 0;
            this.lonmin = 0.0;
            this.lonmax = 0.0;
            this.latmin = 0.0;
            this.latmax = 0.0;
            this.delta_lon = 0.0;
            this.delta_lat = 0.0;
            this.scale = 0.0;
            this.cm = 0.0;
            this.empty = 0.0;
        }
        
        private bool is_valid()
        {
            return (this.magic == 0x11235813);
        }
        
        private bool hdr_needs_flipping()
        {
            return (this.one != 1);
        }
        
        private int read(FileStream fp)
        {
            return 0;
        }
        
        private int write(FileStream fp)
        {
            return 0;
        }
        
        private void flip()
        {
        }
        
        /// <summary>
        /// Fields with no counterpart here get fixed values: an empty pathname, null fvals, zero
        /// padding and is_std true. qbyteflip is derived from the order marker, not copied.
        /// </summary>
        private void toInternalHdr(PeVtmHdr fh)
        {
            fh.pathname = "";
            fh.info = this.info;
            fh.fvals = null;
            fh.ncols = this.ncols;
            fh.nrows = this.nrows;
            fh.hdrlen = this.hdrlen;
            fh.reclen = this.reclen;
            fh.qbyteflip = this.hdr_needs_flipping();
            fh.is_std = true;
            fh.l_pad = 0;
            fh.r_pad = 0;
            fh.file_type = this.file_type;
            fh.lat_dir = this.lat_dir;
            fh.mode = this.mode;
            fh.version = this.version;
            fh.reserved = this.reserved;
            fh.lonmin = this.lonmin;
            fh.lonmax = this.lonmax;
            fh.latmin = this.latmin;
            fh.latmax = this.latmax;
            fh.delta_lon = this.delta_lon;
            fh.delta_lat = this.delta_lat;
            fh.scale = this.scale;
            fh.cm = this.cm;
            fh.empty = this.empty;
        }
        
        /// <summary>
        /// pathname, fvals, padding and the flip flag are not carried over. magic and one get the
        /// values is_valid and hdr_needs_flipping expect, so the result tests as valid and
        /// unflipped.
        /// </summary>
        private void fromInternalHdr(PeVtmHdr hdr)
        {
            this.info = hdr.info;
            this.magic = 0x11235813;
            this.one = 1;
            this.version = hdr.version;
            this.reserved = hdr.reserved;
            this.ncols = hdr.ncols;
            this.nrows = hdr.nrows;
            this.hdrlen = 0;
            this.reclen = hdr.reclen;
            this.file_type = hdr.file_type;
            this.lat_dir = hdr.lat_dir;
            this.mode = hdr.mode;
            this.lonmin = hdr.lonmin;
            this.lonmax = hdr.lonmax;
            this.latmin = hdr.latmin;
            this.latmax = hdr.latmax;
            this.delta_lon = hdr.delta_lon;
            this.delta_lat = hdr.delta_lat;
            this.scale = hdr.scale;
            this.cm = hdr.cm;
            this.empty = hdr.empty;
        }
    }
}
