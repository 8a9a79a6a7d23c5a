/*
 * Registers a vertical transformation method, code 0x1fa40 with no constants function, that shifts
 * each height by a constant offset. The offset comes from parameter slot 0, which defaults fills.
 */
namespace ESRI.ArcGIS.PE
{
    
    internal class PeVtmVTGridFile
    {
        /// <summary>
        /// Forward scales each height by axis1, adds the offset, then scales by axis2; inverse
        /// scales by axis2, subtracts, then scales by axis1. With directions of ±1 the two undo
        /// each other: h = 10, axis1 1, axis2 -1 and offset 5 give (10 + 5) × -1 = -15 forward, and
        /// (-15 × -1 - 5) × 1 = 10 back.
        /// </summary>
        private static int transform(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int transform_direction, int n, double[,] coord, double[] h)
        {
            double offset = parm[0];
            int changed = 0;
            for (int i = 0; i < n; i++)
            {
                switch (transform_direction)
                {
                    case 0:
                        h[i] = ((h[i] * axis1_direction) + offset) * axis2_direction;
                        changed++;
                        break;

                    case 1:
                        h[i] = ((h[i] * axis2_direction) - offset) * axis1_direction;
                        changed++;
                        break;
                }
            }
            // Returns n for direction 0 or 1. For any other direction it returns 0 and leaves h
            // unchanged.
            return changed;
        }
        
        internal static int forward(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
        {
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 0, n, coord, h);
        }
        
        internal static int inverse(double[] sph, double unit_factor, double longitude, double axis1_direction, double axis2_direction, double[] parm, string dataset_name, int[] iconst, float[] fconst, double[] dconst, int n, double[,] coord, double[] h)
        {
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name, iconst, fconst, dconst, 1, n, coord, h);
        }
        
        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter(0x186dc);
            return 1;
        }
        internal static PeVTMethListEntry vector = new PeVTMethListEntry(0x1fa40, "ESRI", "10.1.0", "VTGridFile", new PeVTMethodFunction(PeVtmVTGridFile.forward), new PeVTMethodFunction(PeVtmVTGridFile.inverse), null, new PeVTDefaultsFunction(PeVtmVTGridFile.defaults));

    }
}
