namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// One feature a snapping agent snapped to: how, which feature and where on it.
    /// </summary>
    public class FeatureSnappingResult
    {
        public SnappingType SnappingType { get; internal set; }
        public int Fid { get; internal set; }
        public int PartIndex { get; internal set; }
        public int SegmentIndex { get; internal set; }
    }
}
