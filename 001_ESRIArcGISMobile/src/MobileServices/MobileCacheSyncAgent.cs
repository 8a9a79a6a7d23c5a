/*
 * Keeps one sync agent for each feature, annotation and raster layer of an open mobile cache, and
 * runs these agents in turn to synchronize the whole cache or to download one extent. The agent
 * list is built when the cache opens, or at construction if the cache is already open. It is
 * dropped when the cache closes or when the map document connection is set to null, and each agent
 * gets the current connection whenever that connection changes. Synchronize and DownloadExtent
 * share the State field to turn away a pass started while another is marked Synchronizing, gather
 * every agent's result into one MobileCacheSyncResults and raise ProgressChanged after each agent.
 * BeginDownloadExtent runs DownloadExtent on a thread-pool thread, and EndDownloadExtent hands
 * back its results.
 */
using System;
using ESRI.ArcGIS.Mobile.MobileServices;
using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public class MobileCacheSyncAgent : SyncAgent
    {
        /// <summary>
        /// Null while the cache is closed or after the connection was set to null;
        /// InitializeSyncAgents builds a list only when this is null.
        /// </summary>
        private SyncAgentCollection _syncAgents = null;

        /// <summary>
        /// Raised once per agent, synchronously, on the thread running Synchronize or
        /// DownloadExtent; for BeginDownloadExtent that is a thread-pool thread.
        /// </summary>
        public event EventHandler<MobileCacheSyncAgentProgressEventArgs> ProgressChanged;

        public MobileCacheSyncAgent(MobileCache mobileCache)
            : base(mobileCache)
        {
            // Subscribing before the first build lets a cache that is still closed get its agents
            // later, when it opens.
            mobileCache.Opened += new EventHandler(OnMobileCacheOpened);
            mobileCache.Closing += new EventHandler(OnMobileCacheClosing);
            InitializeSyncAgents();
        }

        public MobileCacheSyncAgent(MobileCache mobileCache, MapDocumentConnection connection)
            : this(mobileCache)
        {
            // The chained constructor has already built the agents if the cache is open, so
            // setting the connection here passes it on to each of them.
            MapDocumentConnection = connection;
        }

        private void OnMobileCacheClosing(object sender, EventArgs e)
        {
            ClearSyncAgents();
        }

        private void ClearSyncAgents()
        {
            // Clear empties the collection before the field is dropped, so a caller still holding
            // the SyncAgents reference sees an empty list rather than old agents.
            if (_syncAgents != null)
                _syncAgents.Clear();
            _syncAgents = null;
        }

        private void OnMobileCacheOpened(object sender, EventArgs e)
        {
            InitializeSyncAgents();
        }

        private void InitializeSyncAgents()
        {
            // Nothing is built if agents already exist or the cache is missing or not open, so
            // repeated Opened events do not duplicate agents.
            if (_syncAgents != null)
                return;

            if (MobileCache == null)
                return;

            if (!MobileCache.IsOpen)
                return;
            
            _syncAgents = new SyncAgentCollection(this);

            // Walks the layers from the last index to the first, so agents are stored, and later
            // run, in reverse layer order; with three layers the loop visits indices 2, 1, 0.
            for (int i = MobileCache.Layers.Count - 1; i >= 0; i--)
            {
                Layer mobileLayer = MobileCache.Layers[i];

                FeatureLayer featureLayer = mobileLayer as FeatureLayer;
                if(featureLayer != null)
                {
                    FeatureLayerSyncAgent featureLayerSyncAgent = new FeatureLayerSyncAgent(featureLayer);
                    // Only feature layer agents are set to bidirectional here; annotation and
                    // raster agents keep the direction their own constructors give them.
                    featureLayerSyncAgent.SynchronizationDirection = SyncDirection.Bidirectional;
                    featureLayerSyncAgent.MapDocumentConnection = MapDocumentConnection;
                    _syncAgents.Add(featureLayerSyncAgent);
                    continue;
                }

                AnnotationLayer annoLayer = mobileLayer as AnnotationLayer;
                if(annoLayer != null)
                {
                    AnnotationLayerSyncAgent annoSyncAgent = new AnnotationLayerSyncAgent(annoLayer);
                    annoSyncAgent.MapDocumentConnection = MapDocumentConnection;
                    _syncAgents.Add(annoSyncAgent);
                    continue;
                }

                // A layer of none of the three types falls through the loop and gets no agent.
                RasterLayer raterLayer = mobileLayer as RasterLayer;
                if(raterLayer != null)
                {
                    RasterLayerSyncAgent rasterSyncAgent = new RasterLayerSyncAgent(raterLayer);
                    rasterSyncAgent.MapDocumentConnection = MapDocumentConnection;
                    _syncAgents.Add(rasterSyncAgent);
                }
            }
        }

        /// <summary>
        /// Null whenever the cache is closed or the connection was cleared, so callers must check
        /// before use.
        /// </summary>
        public SyncAgentCollection SyncAgents
        {
            get { return _syncAgents; }
        }

        public override MapDocumentConnection MapDocumentConnection
        {
            get
            {
                return base.MapDocumentConnection;
            }
            set
            {
                // Setting null drops every agent. They come back only on the cache's next Opened
                // event, not when a non-null connection is set later.
                if (value == null)
                {
                    ClearSyncAgents();
                }
                
                base.MapDocumentConnection = value;
                // Runs after the base value is stored, so agents read the new connection; if the
                // agents were just cleared, it does nothing.
                RrefereshSyncAgentsConnection();
            }
        }

        private void RrefereshSyncAgentsConnection()
        {
            if (_syncAgents == null)
                return;

            // The collection holds only SyncAgent items, so the cast always succeeds.
            foreach (ILayerSyncAgent iSyncAgent in _syncAgents)
            {
                SyncAgent syncAgent = iSyncAgent as SyncAgent;
                syncAgent.MapDocumentConnection = MapDocumentConnection;
            }
        }

        /// <summary>
        /// Returns an empty result without touching State when there are no agents. A call made
        /// while State is Synchronizing does not throw to the caller: the exception is caught below
        /// and returned in results.Exception.
        /// </summary>
        public override SyncResults Synchronize()
        {
            MobileCacheSyncResults results = new MobileCacheSyncResults();
            bool rejected = false;
            try
            {
                if (_syncAgents == null || _syncAgents.Count == 0)
                    return results;

                //This function is not allowed to be called during downloading extent.
                if (State == SyncState.Synchronizing)
                {
                    // The rejected flag stops the finally block from resetting State, which
                    // belongs to the pass already running.
                    rejected = true;
                    throw new InvalidOperationException("Already Synchronizing.");
                }

                State = SyncState.Synchronizing;

                foreach (SyncAgent syncAgent in _syncAgents)
                {
                    // Cancellation is checked before each agent, so an agent that has already
                    // started finishes. The early return still runs the finally block, which stops
                    // the session with the canceled flag and sets State back to Ready.
                    if (Canceled)
                        return results;

                    SyncResults syncResults = syncAgent.Synchronize();
                    CollectProgress(results, syncAgent, syncResults);
                    // A failed agent's result is still recorded and reported, but its sizes are
                    // left out of the totals. For example, if two agents report 100 and 50 bytes
                    // received and the second one has an exception, the total received is 100.
                    if (syncResults.Exception == null)
                    {
                        results.DataSizeReceived += syncResults.DataSizeReceived;
                        results.DataSizeSent += syncResults.DataSizeSent;
                    }
                }
            }
            catch (Exception ex)
            {
                // An exception from any agent ends the loop and is returned in the results instead
                // of being thrown.
                results.Exception = ex;
            }
            finally
            {
                results.StopSession(Canceled);
                if (!rejected)
                    State = SyncState.Ready;
            }

            return results;
        }

        /// <summary>
        /// Carries the extent and scale range from BeginDownloadExtent to the thread-pool worker,
        /// along with the result that the worker stores.
        /// </summary>
        private class DownloadAsyncResult : LazyAsyncResult<MobileCacheSyncResults>
        {
            public DownloadAsyncResult(Geometries.Envelope extent, double minScale, double maxScale,
                AsyncCallback callback, object userState)
                : base(callback, userState)
            {
                this.Extent = extent;
                this.MinScale = minScale;
                this.MaxScale = maxScale;
            }

            public Geometries.Envelope Extent
            {
                get;
                private set;
            }

            public double MinScale
            {
                get;
                private set;
            }

            public double MaxScale
            {
                get;
                private set;
            }
        }

        /// <summary>
        /// Accepts only agents that implement ILayerSyncAgent and belong to the owner's mobile
        /// cache; both Add and indexer assignment throw ArgumentException otherwise.
        /// </summary>
        public class SyncAgentCollection : Collection<SyncAgent>
        {
            private MobileCacheSyncAgent m_owner;

            internal SyncAgentCollection(MobileCacheSyncAgent owner)
            {
                this.m_owner = owner;
            }

            protected override void InsertItem(int index, SyncAgent item)
            {
                if (item.MobileCache != m_owner.MobileCache)
                    throw new System.ArgumentException();

                ILayerSyncAgent iSyncAgent = item as ILayerSyncAgent;
                if (iSyncAgent == null)
                    throw new System.ArgumentException();

                base.InsertItem(index, item);
            }

            protected override void SetItem(int index, SyncAgent item)
            {
                if (item.MobileCache != m_owner.MobileCache)
                    throw new System.ArgumentException();

                ILayerSyncAgent iSyncAgent = item as ILayerSyncAgent;
                if (iSyncAgent == null)
                    throw new System.ArgumentException();

                base.SetItem(index, item);
            }

            public SyncAgent this[string layerName]
            {
                get
                {
                    // Returns the first agent whose layer name matches case-insensitively, or null
                    // if none matches.
                    if (String.IsNullOrEmpty(layerName))
                        throw new ArgumentNullException("layerName");

                    foreach (SyncAgent syncAgent in this)
                    {
                        ILayerSyncAgent iSyncAgent = syncAgent as ILayerSyncAgent;
                        if (String.Compare(iSyncAgent.Layer.Name, layerName, true) == 0)
                        {
                            return syncAgent;
                        }
                    }
                    
                    return null;
                }
            }

            /// <summary>
            /// Matches by layer name, not by reference, with the same case-insensitive comparison,
            /// so a different Layer object with an equal name finds the same agent.
            /// </summary>
            public SyncAgent this[Layer layer]
            {
                get
                {
                    if (layer == null)
                        throw new System.ArgumentNullException("layer");
                    
                    foreach (SyncAgent syncAgent in this)
                    {
                        ILayerSyncAgent iSyncAgent = syncAgent as ILayerSyncAgent;
                        if (String.Compare(iSyncAgent.Layer.Name, layer.Name, true) == 0)
                        {
                            return syncAgent;
                        }
                    }

                    return null;
                }
            }
        }

        /// <summary>
        /// Returns at once; the download runs on a thread-pool thread, and the callback and
        /// userState go to the async result.
        /// </summary>
        public IAsyncResult BeginDownloadExtent(Geometries.Envelope extent, double minScale, double maxScale, AsyncCallback callback, object userState)
        {
            DownloadAsyncResult ar = new DownloadAsyncResult(extent, minScale, maxScale,
                callback, userState);
            System.Threading.ThreadPool.QueueUserWorkItem(this.DownloadAsync, ar);
            return ar;
        }

        private void DownloadAsync(object state)
        {
            
            DownloadAsyncResult ar = state as DownloadAsyncResult;
            if (State == SyncState.Synchronizing)
            {
                // A pass that is still running is asked to cancel before the download starts. If
                // State has not returned to Ready by then, DownloadExtent records an
                // InvalidOperationException in its results.
                this.Cancel();
            }
            try
            {
                ar.Result = DownloadExtent(ar.Extent, ar.MinScale, ar.MaxScale);
            }
            finally
            {
                // Complete runs in the finally block, so the async result is completed even if the
                // download throws.
                ar.Complete();
            }
        }

        /// <summary>
        /// Same flow as Synchronize, but it calls each agent's DownloadExtent with the given extent
        /// and scale range. With no agents it returns empty results without touching State.
        /// </summary>
        public MobileCacheSyncResults DownloadExtent(Geometries.Envelope extent, double minScale, double maxScale)
        {
            MobileCacheSyncResults results = new MobileCacheSyncResults();
            bool rejected = false;
            try
            {
                if (_syncAgents == null || _syncAgents.Count == 0)
                    return results;

                //This function is not allowed to be called during synchronizing.
                if (State == SyncState.Synchronizing)
                {
                    rejected = true;
                    throw new InvalidOperationException("Already Downloading an Extent.");
                }

                State = SyncState.Synchronizing;
                foreach (SyncAgent syncAgent in _syncAgents)
                {
                    ILayerSyncAgent iSyncAgent = syncAgent as ILayerSyncAgent;
                    if (iSyncAgent != null)
                    {
                        if (Canceled)
                            return results;

                        SyncResults syncResults = iSyncAgent.DownloadExtent(extent, minScale, maxScale);
                        CollectProgress(results, syncAgent, syncResults);
                        if (syncResults.Exception == null)
                        {
                            results.DataSizeReceived += syncResults.DataSizeReceived;
                            results.DataSizeSent += syncResults.DataSizeSent;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                results.Exception = ex;
            }
            finally
            {
                results.StopSession(Canceled);
                if (!rejected)
                    State = SyncState.Ready;
            }

            return results;
        }

        public MobileCacheSyncResults EndDownloadExtent(IAsyncResult ar)
        {
            if (ar == null)
                throw new ArgumentNullException("ar");
            // Only the object returned by BeginDownloadExtent is accepted, and any other
            // IAsyncResult throws ArgumentException. The async result is disposed once its value
            // has been returned.
            using (DownloadAsyncResult result = ar as DownloadAsyncResult)
            {
                if (result == null)
                    throw new ArgumentException();

                return result.WaitForCompletion();
            }
        }

        private void CollectProgress(MobileCacheSyncResults results, SyncAgent agent, SyncResults agentResults)
        {
            // The agent's result is added to results.SyncResults before ProgressChanged is raised,
            // so handlers already see this agent in the results.
            results.SyncResults.Add(agent, agentResults);
            OnProgressChanged(agent, agentResults);
        }

        private void OnProgressChanged(SyncAgent agent, SyncResults results)
        {
            // No event arguments are built when no handler is subscribed.
            if (ProgressChanged == null)
                return;
            
            MobileCacheSyncAgentProgressEventArgs e = new MobileCacheSyncAgentProgressEventArgs(agent, results);
            ProgressChanged(this, e);
        }
    }
}
