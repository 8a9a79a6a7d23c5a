using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Posts local edits for several layers; the result maps are keyed by layer name.
  /// </summary>
  public sealed class PostFeaturesRequest : Request
  {
    public IList<FeatureLayer> Layers { get;}
    /// <summary>
    /// Errors are keyed by layer and then by feature id, with the error text as the value.
    /// </summary>
    public Dictionary<string, IDictionary<int, string>> Errors { get;}
    /// <summary>
    /// Deletedfeatures and DeletedFeatures differ only by case and both stay public.
    /// </summary>
    public IDictionary<string, IList<int>> Deletedfeatures { get; }
    public IDictionary<string, IList<int>> DeletedFeatures { get; }
    public IDictionary<string, IList<int>> ModifiedFeatures { get; }
    /// <summary>
    /// For added features the inner map pairs each local id with the id assigned by the server.
    /// </summary>
    public IDictionary<string, IDictionary<int, int>> AddedFeatures { get;}
    public override void Resubmit() { }
  }
}
