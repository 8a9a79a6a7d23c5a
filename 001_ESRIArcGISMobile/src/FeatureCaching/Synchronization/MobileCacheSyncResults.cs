using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
  /// <summary>
  /// This class encapsulates Sync results from a 2-way Mobile Cache Sync Session.
  /// </summary>
  public class MobileCacheSyncResults : SyncResults
  {
    private Dictionary<SyncAgent, SyncResults> _internalSyncResults;

    /// <summary>
    /// Constructor.
    /// </summary>
    public MobileCacheSyncResults()
      : base()
    { }

    /// <summary>
    /// This is the collection of sync keys from the 2-way Mobile Cache Sync.
    /// </summary>
    public IDictionary<SyncAgent, SyncResults> SyncResults
    {
      get
      {
        // Created on first access, so the getter never returns null and callers can add entries
        // directly.
        if (_internalSyncResults == null)
        {
          _internalSyncResults = new Dictionary<SyncAgent, SyncResults>();
        }
        return _internalSyncResults;
      }
    }
  }
}
