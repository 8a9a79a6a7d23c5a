using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Contains the results associated with the synchronization.  
    /// </summary>
    public class MobileCacheSyncResults : SyncResults
    {
        private Dictionary<SyncAgent, SyncResults> _internalSyncResults;

        /// <summary>
        /// Create a new instance of the sync results object.
        /// </summary>
        public MobileCacheSyncResults() { }

        /// <summary>
        /// A collection of the results from the synchronization
        /// that was performed between this MobileCache and 
        /// all SyncAgents of the MobileService, keyed by SyncAgent.
        /// </summary>
        public IDictionary<SyncAgent, SyncResults> SyncResults
        {
            get
            {
                // Created on first access, so the property never returns null and every caller
                // gets the same dictionary. The lazy creation is not synchronized across threads.
                if (_internalSyncResults == null)
                {
                    _internalSyncResults = new Dictionary<SyncAgent, SyncResults>();
                }
                return _internalSyncResults;
            }
        }
    }
}
