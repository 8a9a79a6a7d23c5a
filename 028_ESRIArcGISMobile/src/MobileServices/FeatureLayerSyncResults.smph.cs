using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Per-layer sync results: lists of feature ids for the download side and the upload side.
  /// </summary>
  public class FeatureLayerSyncResults : SyncResults
  {
    public FeatureLayerSyncResults() { }
    public IList<int> FeaturesRemovedFromCache { private set; get; }
    public IList<int> FeaturesUpdatedInCache { private set; get; }
    public IList<int> FeaturesAddedInCache { private set; get; }
    /// <summary>
    /// Maps each local id to the id the server assigned on upload.
    /// </summary>
    public IDictionary<int, int> NewFeaturesUploaded { private set; get; }
    public IList<int> DeletedFeaturesUploaded { private set; get; }
    public IList<int> ModifiedFeaturesUploaded { private set; get; }
    /// <summary>
    /// Upload errors are keyed by feature id with the error text as the value.
    /// </summary>
    public IDictionary<int, string> UploadedFeaturesErrors { private set; get; }
  }
}
