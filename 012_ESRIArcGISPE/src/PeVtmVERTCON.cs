/*
 * Registers a vertical transformation method whose forward and inverse routines both call
 * transform; they differ only in the direction flag, 0 or 1, and both pass interp 1. transform
 * feeds precomputed constants to PeVtm.std_transform when all three constant arrays are given.
 * Otherwise it opens the named grid dataset, reads its header, transforms, and closes the file.
 * constants loads the same header from file to build reusable constants, and defaults places the
 * dataset parameter in slot 15.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeVtmVERTCON
    {
        internal static PeVTMethListEntry vector = new PeVTMethListEntry(129658, "ESRI", "10.1.0", "VERTCON", new PeVTMethodFunction(PeVtmVERTCON.forward), new PeVTMethodFunction(PeVtmVERTCON.inverse), new PeVTConstFunction(PeVtmVERTCON.constants), new PeVTDefaultsFunction(PeVtmVERTCON.defaults));

        private static int transform(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int transform_direction, int interp, int n, double[,] coord, double[] h)
        {
            PeVtmHdr hdr = new PeVtmHdr();
            int changed = 0;
            // If any one of the three arrays is null, the dataset file is used and the other
            // arrays are ignored.
            if (iconst != null && fconst != null && dconst != null)
            {
                // The header calls report success as 0; on failure nothing is transformed and 0 is
                // returned.
                if (hdr.from_data(iconst, fconst, dconst) == 0)
                    changed = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
            }
            else if (PeVtmVERTCONHdr.file_open(hdr, dataset_name) == 0)
            {
                if (PeVtmVERTCONHdr.from_file(hdr, 0) == 0)
                    changed = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
                // Close runs whenever the file opened, whether or not the header read succeeded.
                hdr.close();
            }
            return changed;
        }

        internal static int forward(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
        {
            return PeVtmVERTCON.transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 0, 1, n, coord, h);
        }

        internal static int inverse(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
        {
            return PeVtmVERTCON.transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 1, 1, n, coord, h);
        }

        internal static PeConstants constants(string dataset_name)
        {
            PeConstants peConstants = null;
            PeVtmHdr hdr = new PeVtmHdr();
            if (hdr != null && PeVtmVERTCONHdr.file_open(hdr, dataset_name) == 0)
            {
                if (PeVtmVERTCONHdr.from_file(hdr, 0) == 0)
                    peConstants = hdr.std_load_constants();
                hdr.close();
            }
            return peConstants;
        }

        internal static int defaults(PeParameter[] parms)
        {
            // Writes slot 15 of the caller's array, which must hold at least 16 entries, then
            // returns 1.
            parms[15] = PeParmList.getParameter(100047);
            return 1;
        }
    }
}
