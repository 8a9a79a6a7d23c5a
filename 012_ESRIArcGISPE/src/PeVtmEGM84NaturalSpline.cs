/*
 * Registers a vertical transformation method under code 0x1fba9 with forward, inverse, constants
 * and defaults delegates. Both directions share one transform that builds a PeVtmHdr, either from
 * preloaded constant arrays or by opening the named dataset file, and then passes the points to
 * PeVtm.std_transform with interpolation code 2. constants reads the same file header and returns
 * the constant set that later calls can supply instead.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeVtmEGM84NaturalSpline
    {
        internal static PeVTMethListEntry vector = new PeVTMethListEntry(0x1fba9, "ESRI", "10.1.0", "EGM84_Natural_Spline", new PeVTMethodFunction(PeVtmEGM84NaturalSpline.forward), new PeVTMethodFunction(PeVtmEGM84NaturalSpline.inverse), new PeVTConstFunction(PeVtmEGM84NaturalSpline.constants), new PeVTDefaultsFunction(PeVtmEGM84NaturalSpline.defaults));
        
        /// <summary>
        /// Returns std_transform's count, or 0 when the header can't be built. When iconst, fconst
        /// and dconst are all non-null, the file is never opened, even if from_data fails.
        /// Otherwise, after a successful open, the file is closed whether or not its header read
        /// works.
        /// </summary>
        private static int transform(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int transform_direction, int interp, int n, double[,] coord, double[] h)
        {
            PeVtmHdr hdr = new PeVtmHdr();
            int changed = 0;
            if ((iconst != null) && ((fconst != null) && (dconst != null)))
            {
                if (hdr.from_data(iconst, fconst, dconst) == 0)
                {
                    changed = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
                }
                return changed;
            }
            if (PeVtmEGM84Hdr.file_open(hdr, dataset_name) == 0)
            {
                if (PeVtmEGM84Hdr.from_file(hdr, 0) == 0)
                {
                    changed = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction, transform_direction, n, coord, h);
                }
                hdr.close();
            }
            return changed;
        }
        
        /// <summary>
        /// transform_direction 0. inverse passes 1; both use interpolation code 2.
        /// </summary>
        internal static int forward(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
        {
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 0, 2, n, coord, h);
        }
        
        internal static int inverse(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
        {
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 1, 2, n, coord, h);
        }
        
        /// <summary>
        /// Returns null if the file won't open or its header won't read. The file is closed after
        /// any successful open.
        /// </summary>
        internal static PeConstants constants(string dataset_name)
        {
            PeConstants result = null;
            PeVtmHdr file = new PeVtmHdr();
            if ((file != null) && (PeVtmEGM84Hdr.file_open(file, dataset_name) == 0))
            {
                if (PeVtmEGM84Hdr.from_file(file, 0) == 0)
                {
                    result = file.std_load_constants();
                }
                file.close();
            }
            return result;
        }
        
        /// <summary>
        /// Slot 15 gets the parameter for code 100047.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[15] = PeParmList.getParameter(100047);
            return 1;
        }
    }
}
