/*
 * Pairs a feature count with an envelope. Both are set once by the internal constructor and can
 * only be read afterwards.
 */
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    public class DecomposedExtent
    {
        internal DecomposedExtent(int featureCount, Envelope extent)
        {
            this.FeatureCount = featureCount;
            this.Extent = extent;
        }

        public int FeatureCount { get; private set; }
        public Envelope Extent { get; private set; }
    }
}
