namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Counts features on one layer that match a QueryFilter.
  /// </summary>
  public sealed class GetFeatureCountRequest : SingleLayerRequest
  {
    public QueryFilter QueryFilter { get;}
    /// <summary>
    /// This Layer hides the base Layer and returns a FeatureLayer.
    /// </summary>
    public FeatureLayer Layer { get;}
    public int FeatureCount { get;}
    /// <summary>
    /// Overrides Resubmit so the same request can be sent again.
    /// </summary>
    public override void Resubmit() { }
  }
}
