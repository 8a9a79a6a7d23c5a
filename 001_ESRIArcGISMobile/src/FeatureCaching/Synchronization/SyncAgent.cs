using System;
using System.Threading;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// Synchronize two explicit caches. The source
    /// represents the mobile cache that contains new or updated changes. The mobile cache can be downloaded from a server,
    /// such as an ArcGIS Server, or from a local file cache. The target represents the mobile cache that will be updated to
    /// synchronize with the source changes.
    /// </summary>
    public abstract class SyncAgent : IDisposable
    {
        /// <summary>
        /// Holds a SyncState as an int so that Interlocked can update it.
        /// </summary>
        private int _syncState;
        public event EventHandler StateChanged;
        private MapDocumentConnection _mapDocumentConnection;
        private ManualResetEvent _synchronizationFinished;
        /// <summary>
        /// 1 means canceled and 0 means not canceled. It is an int so that Interlocked can be used
        /// on it.
        /// </summary>
        private int _intCanceled;

        #region constructors

        /// <summary>
        /// SyncAgent constructor.
        /// </summary>
        protected SyncAgent(MapDocumentConnection mapDocumentConnection)
        {
            // Starts signaled because no synchronization is running, so Cancel does not block.
            _synchronizationFinished = new ManualResetEvent(true);
            this.MapDocumentConnection = mapDocumentConnection;
        }
        protected SyncAgent(MobileCache mobileCache)
        {

            _synchronizationFinished = new ManualResetEvent(true);
            this.MobileCache = mobileCache;
        }
        #endregion
        #region public properties
        public virtual bool IsValid
        {
            get { return this.MobileCache != null && this.MapDocumentConnection != null; }
        }

        /// <summary>
        /// The map document connection to an ArcGIS Server feature service, from which to download data as part of the synchronization process.
        /// The map document connection cannot be changed after the synchronization process has started.
        /// </summary>
        public virtual MapDocumentConnection MapDocumentConnection
        {
            get { return _mapDocumentConnection; }
            set
            {
                // Outside the Ready state a null value is rejected, but a non-null value is
                // accepted in any state.
                if (this.State != SyncState.Ready && value == null)
                    throw new InvalidOperationException();
                _mapDocumentConnection = value;
            }
        }
        #endregion

        #region private properties
        internal MobileCache MobileCache { get; set; }

        internal CacheVersion CacheVersion
        {
            get
            {
                return this.MobileCache.Schema.Version;
            }
        }
        #endregion
        
        /// <summary>
        /// The state of synchronization.
        /// </summary>
        public SyncState State
        {
            get
            {
                return (SyncState)_syncState;
            }
            protected set
            {
                // Exchange makes the change atomic, and when the state is unchanged no event is
                // raised. Only the thread that actually changes the state runs the side effects
                // below.
                int oldState = Interlocked.Exchange(ref _syncState, (int)value);
                if (oldState == (int)value)
                    return;

                switch (value)
                {
                    case SyncState.Ready:
                        _synchronizationFinished.Set();
                        break;
                    case SyncState.Synchronizing:
                        // Clears any earlier cancel so a new run does not start canceled. Reset
                        // then makes Cancel wait until the state returns to Ready.
                        Interlocked.Exchange(ref _intCanceled, 0);
                        _synchronizationFinished.Reset();
                        break;
                }
                OnStateChanged();
            }
        }
        protected virtual void OnStateChanged()
        {
            //invoke the state changed event
            if (this.StateChanged != null)
                this.StateChanged(this, EventArgs.Empty);
        }
        /// <summary>
        /// Check whether current synchronization process has been canceled
        /// </summary>
        public bool Canceled
        {
            get
            {
                // Comparing 1 with 1 never changes the value, so this is an atomic read.
                return Interlocked.CompareExchange(ref _intCanceled, 1, 1) == 1;
            }
        }
        /// <summary>
        /// Cancels synchronize process
        /// </summary>
        /// <remarks>
        /// This function is different from <see cref="ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization.MapDocumentConnection.Abort"/> .
        /// Cancel() aborts the entire synchronization process while MapDocumentConnection.Abort() aborts only one request to the server.
        /// </remarks>
        public void Cancel()
        {
            // When nothing is running there is nothing to cancel, and waiting would have no
            // purpose.
            if (State == SyncState.Ready)
                return;

            // Only a change from 0 to 1 takes effect, so repeated calls are harmless.
            Interlocked.CompareExchange(ref _intCanceled, 1, 0);

            _mapDocumentConnection.Abort();
            // Blocks until State is set back to Ready. If this runs on the thread doing the
            // synchronization and that thread never sets Ready, it blocks forever.
            this._synchronizationFinished.WaitOne();
        }

        /// <summary>
        /// When overridden in inherited classes, performs a bi-directional synchronization
        /// </summary>
        public abstract SyncResults Synchronize();

        #region AsyncResult implementation
        /// <summary>
        /// Wraps another IAsyncResult and passes its members through, while also carrying the
        /// delegate so the matching end call can be made.
        /// </summary>
        internal class SyncAgentAsyncResult<T> : IAsyncResult
        {

            IAsyncResult _internalAsyncResult;
            internal SyncAgentAsyncResult(IAsyncResult internalAsynResult, T asyncDelegate)
            {
                this.AsyncDelegate = asyncDelegate;
                _internalAsyncResult = internalAsynResult;
            }

            public T AsyncDelegate { get; private set; }

            public object AsyncState
            {
                get { return _internalAsyncResult.AsyncState; }
            }

            public System.Threading.WaitHandle AsyncWaitHandle
            {
                get { return _internalAsyncResult.AsyncWaitHandle; }
            }

            public bool CompletedSynchronously
            {
                get { return _internalAsyncResult.CompletedSynchronously; }
            }

            public bool IsCompleted
            {
                get { return _internalAsyncResult.IsCompleted; }
            }
        }
        #endregion
        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            _synchronizationFinished.Close();
        }
        #region " IDisposable Support "
        public void Dispose()
        {
            // Dispose of managed and unmanaged resources.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

    }
}
