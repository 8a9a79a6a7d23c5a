namespace ESRI.ArcGIS.Mobile.Sketch
{
    /// <summary>
    /// Structure to denote result type which contains information about Snapping performed on Moving Vertex.
    /// Contains more around where we snapped.
    /// </summary>
    public class FeatureSnappingResult
    {
        /// <summary>
        /// Which kind of snapping was performed.
        /// </summary>
        public SnappingType SnappingType { get; internal set; }
        /// <summary>
        /// Fid which where we snapped to.
        /// </summary>
        public int Fid { get; internal set; }
        /// <summary>
        /// Part Index of the Fid where we snapped.
        /// </summary>
        public int PartIndex { get; internal set; }
        /// <summary>
        /// Segment Index on the Part where we snapped. 
        /// If it was Vertex Snapping, this is the closest Segment to the Vertex that snapped
        /// </summary>
        public int SegmentIndex { get; internal set; }
    }
}
