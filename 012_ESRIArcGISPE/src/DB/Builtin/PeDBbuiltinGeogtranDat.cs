/*
 * Exposes three static arrays through getters that return the stored array references themselves,
 * so every caller sees and shares the same arrays.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    internal partial class PeDBbuiltinGeogtranDat
    {
        /// <summary>
        /// Static fields default to null, so each getter returns null until its field is assigned.
        /// </summary>
        private static PeDBbuiltinGeogtran[] list;
        private static int[] pcodes;
        private static double[] pvalues;

        internal static PeDBbuiltinGeogtran[] getList()
        {
            return list;
        }

        internal static int[] getPcodes()
        {
            return pcodes;
        }

        internal static double[] getPvalues()
        {
            return pvalues;
        }
    }
}
