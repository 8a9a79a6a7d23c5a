using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
  /// <summary>
  /// The results of a sync for one <see cref="MapDocumentConnection"/> and one <see cref="FeatureSource"/>.
  /// </summary>
  public class FeatureSyncResults : SyncResults
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="FeatureSyncResults"/> class.
    /// </summary>
    public FeatureSyncResults()
    {
      // Every collection is created here, so none of these properties is ever null.
      ProgressEventArgs = new FeatureSyncProgressEventArgs();
      // The internal Add methods cast these properties back to List<int>, so they must remain
      // List<int> instances.
      FeaturesRemovedFromCache = new List<int>();
      FeaturesUpdatedInCache = new List<int>();
      FeaturesAddedInCache = new List<int>();
      // Keyed by fid, with the upload error message as the value.
      UploadedFeaturesErrors = new Dictionary<int, string>();
      NewFeaturesUploaded = new Dictionary<int, int>();
      DeletedFeaturesUploaded = new List<int>();
      ModifiedFeaturesUploaded = new List<int>();
    }

    /// <summary> Gets a list of the Fids removed from the local FeatureSource during the sync. </summary>
    /// <value> The features deleted in the local cache. </value>
    public IList<int> FeaturesRemovedFromCache { get; private set; }

    /// <summary> Adds the removed features to FeatureRemovedFromCache property. </summary>
    /// <param name="features"> The features removed from the cache. </param>
    internal void AddRemovedFeatures(IList<int> features)
    {
      // Null or empty input is ignored, so callers may pass an empty query result straight in.
      if (features == null || features.Count == 0)
        return;

      ((List<int>)FeaturesRemovedFromCache).AddRange(features);
    }

    /// <summary> Gets a list of the FIDs updated in the local FeatureSource during the sync. </summary>
    /// <value> The features updated in the local cache. </value>
    public IList<int> FeaturesUpdatedInCache { get; private set; }

    /// <summary> Adds the updated features to FeatureUpdatedInCache property. </summary>
    /// <param name="features"> The features updated in the cache. </param>
    internal void AddUpdatedFeatures(IList<int> features)
    {
      ((List<int>)FeaturesUpdatedInCache).AddRange(features);
    }

    /// <summary> Gets a list of the FIDs added to the local FeatureSource during the sync. </summary>
    /// <value> The features added in the local cache. </value>
    public IList<int> FeaturesAddedInCache { get; private set; }

    /// <summary> Adds the added features to FeatureAddedInCache property. </summary>
    /// <param name="features"> The features added in the cache. </param>
    internal void AddAddedFeatures(IList<int> features)
    {
      ((List<int>)FeaturesAddedInCache).AddRange(features);
    }

    /// <summary> Used to report the progress during sync between the server and cache </summary>
    /// <value> Information detailing the current progress of a FeatureSyncAgent during a sync. </value>
    internal FeatureSyncProgressEventArgs ProgressEventArgs { get; private set; }

    /// <summary> Gets a dictionary of feature ids and the respective moved ids uploaded to the remote FeatureSource. </summary>
    /// <value> The success uploading new ids. </value>
    public IDictionary<int, int> NewFeaturesUploaded { get; private set; }

    /// <summary> Gets a list of the fids of the features deleted from the remote FeatureSource. </summary>
    /// <value> The success uploading deleted ids. </value>
    public IList<int> DeletedFeaturesUploaded { get; private set; }

    /// <summary> Gets a list of the fids of the features modified in the remote FeatureSource. </summary>
    /// <value> The success uploading changed ids. </value>
    public IList<int> ModifiedFeaturesUploaded { get; private set; }

    /// <summary> Gets a list of the fids and errors of the features that did not upload to the remote FeatureSource. </summary>
    /// <value> A list of failures. </value>
    public IDictionary<int, string> UploadedFeaturesErrors { get; private set; }
  }
}
