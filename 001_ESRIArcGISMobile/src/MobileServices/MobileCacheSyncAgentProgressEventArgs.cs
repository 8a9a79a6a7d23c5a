using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Reports that one layer's agent of a mobile cache synchronization has finished, with its
    /// results.
    /// </summary>
    public class MobileCacheSyncAgentProgressEventArgs : EventArgs
    {
        public MobileCacheSyncAgentProgressEventArgs(SyncAgent agent, SyncResults results)
        {
            SyncAgent = agent;
            SyncResults = results;
        }

        public SyncResults SyncResults { get; private set; }

        public SyncAgent SyncAgent { get; private set; }
    }
}
