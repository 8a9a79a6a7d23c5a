using System;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// Represents a progress update event
    /// </summary>
    public class MobileCacheSyncAgentProgressEventArgs : EventArgs
    {
        SyncResults _results;
        SyncAgent _agent;

        /// <summary>
        /// Creates a new instance of MobileCacheSyncAgentProgressEventArgs
        /// </summary>
        public MobileCacheSyncAgentProgressEventArgs(SyncAgent agent, SyncResults results)
        {
            _agent = agent;
            _results = results;
        }

        /// <summary>
        /// Gets the SyncResults
        /// </summary>
        public SyncResults SyncResults
        {
            get
            {
                return _results;
            }
        }

        /// <summary>
        /// Gets the SyncAgent
        /// </summary>
        public SyncAgent SyncAgent
        {
            get
            {
                return _agent;
            }
        }
    }
}
