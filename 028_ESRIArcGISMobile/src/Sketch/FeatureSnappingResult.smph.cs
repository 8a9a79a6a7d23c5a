namespace ESRI.ArcGIS.Mobile.Sketch
{
  /// <summary>
  /// Result of snapping to a feature; all of its setters are internal.
  /// </summary>
  public class FeatureSnappingResult
  {
    public FeatureSnappingResult() { }
    public SnappingType SnappingType { get; internal set; }
    public int Fid { get; internal set; }
    public int PartIndex { get; internal set; }
    public int SegmentIndex { get; internal set; }
  }
}
