using System;
using System.Threading;
using System.Runtime.CompilerServices;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// An agent which performs Mobile Services synchronization operations.
    /// </summary>
    public abstract class SyncAgent
    {
        /// <summary>
        /// Stored as int because Interlocked has no enum overloads. _intCanceled is a 0/1 flag for
        /// the same reason.
        /// </summary>
        private int _syncState = (int)SyncState.Ready;
        private MapDocumentConnection _mapDocumentConnection;
        private ManualResetEvent _synchronizationFinished;
        private int _intCanceled = 0;

        /// <summary>
        /// Initializes a new instance of the <see cref="SyncAgent"/> class using connection to a mapDocument.
        /// </summary>
        /// <param name="mapDocumentConnection">A connection to a MapDocument to use for Mobile Services synchronization operations.</param>
        protected SyncAgent(MapDocumentConnection mapDocumentConnection)
        {
            // The event starts signalled, meaning no synchronization is running, so a wait on it
            // returns at once.
            _synchronizationFinished = new ManualResetEvent(true);
            MapDocumentConnection = mapDocumentConnection;
        }


        /// <summary>
        /// Initializes a new instance of the <see cref="SyncAgent"/> class using a mobile cache.
        /// </summary>
        /// <param name="mobileCache">The mobile cache to synchronize.</param>
        protected SyncAgent(MobileCache mobileCache)
        {
            _synchronizationFinished = new ManualResetEvent(true);
            // This constructor leaves MapDocumentConnection null, so IsValid stays false until one
            // is assigned.
            MobileCache = mobileCache;
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="SyncAgent"/> is valid.
        /// </summary>
        /// <value><c>true</c> if valid; otherwise, <c>false</c>.</value>
        public virtual bool IsValid
        {
            get
            {
                return (MobileCache != null && MapDocumentConnection != null);
            }
        }


        /// <summary>
        /// Gets or sets the map document connection.
        /// </summary>
        /// <value>The map document connection.</value>
        /// <exception cref="System.InvalidOperationException">The value is <see langword="null"/> while the agent is not ready.</exception>
        public virtual MapDocumentConnection MapDocumentConnection
        {
            get
            {
                return _mapDocumentConnection;
            }
            set
            {
                // Null is accepted only while the agent is Ready.
                if (this.State != SyncState.Ready && value == null)
                {
                    throw new InvalidOperationException();
                }
                _mapDocumentConnection = value;
            }
        }


        internal MobileCache MobileCache
        {
            get;
            set;
        }


        internal CacheVersion CacheVersion
        {
            get
            {
                // Requires MobileCache to be set. With null this throws NullReferenceException.
                return MobileCache.CacheVersion;
            }
        }

        /// <summary>
        /// Gets the sync state.
        /// </summary>
        /// <value>The state.</value>
        public SyncState State
        {
            get { return (SyncState)_syncState; }
            protected set
            {
                // Exchange returns the previous value. Setting the current state again is a no-op
                // and raises no event, and when two threads set the same state only one of them
                // raises it.
                if (Interlocked.Exchange(ref _syncState, (int)value) == (int)value) return;
                switch (value)
                {
                    case SyncState.Ready:
                        // Reaching Ready releases any Cancel waiting on the event.
                        _synchronizationFinished.Set();
                        break;
                    case SyncState.Synchronizing:
                        // Entering Synchronizing clears any earlier cancel and unsignals the
                        // event, so a Cancel issued after this blocks until Ready.
                        Interlocked.Exchange(ref _intCanceled, 0);
                        _synchronizationFinished.Reset();
                        break;
                }

                // Raised on the thread that set the state.
                OnStateChanged();
            }
        }

        /// <summary>
        /// Called when the agent state changed.
        /// </summary>
        protected virtual void OnStateChanged()
        {
            if (StateChanged != null) StateChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Initiates synchronous synchronization between the mapDocument specified as <see cref="MapDocumentConnection"/> and the client cache.
        /// </summary>
        /// <returns>A <see cref="SyncResults"/> containing edited features and features that were posted to the server.</returns>
        public abstract SyncResults Synchronize();

        /// <summary>
        /// Occurs when the <see cref="SyncAgent.State"/> changed.
        /// </summary>
        public event EventHandler StateChanged;

        /// <summary>
        /// Gets a value indicating whether [canceled].
        /// </summary>
        /// <value><c>true</c> if canceled; otherwise, <c>false</c>.</value>
        public bool Canceled
        {
            // Comparing 1 with 1 writes only the value already there, so this is an atomic read
            // that leaves the flag unchanged.
            get { return Interlocked.CompareExchange(ref this._intCanceled, 1, 1) == 1; }
        }

        /// <summary>
        /// Requests a cancel for this <see cref="SyncAgent"/> instance.
        /// </summary>
        public void Cancel()
        {
            // Does nothing while Ready. Otherwise it raises the flag, aborts the connection and
            // blocks until State returns to Ready. The thread that will set Ready must not be the
            // one calling this.
            if (State == SyncState.Ready) return;
            Interlocked.CompareExchange(ref this._intCanceled, 1, 0);
            _mapDocumentConnection.Abort();
            _synchronizationFinished.WaitOne();
        }

        /// <summary>
        /// Forwards every IAsyncResult member to the wrapped result and carries the delegate
        /// alongside it.
        /// </summary>
        internal class SyncAgentAsyncResult<T> : IAsyncResult
        {
            private T m_asyncDelegate;
            private IAsyncResult m_internalAsyncResult;

            internal SyncAgentAsyncResult(IAsyncResult internalAsynResult, T asyncDelegate)
            {
                m_asyncDelegate = asyncDelegate;
                m_internalAsyncResult = internalAsynResult;
            }

            public T AsyncDelegate
            {
                get
                {
                    return m_asyncDelegate;
                }
            }

            public Object AsyncState
            {
                get
                {
                    return m_internalAsyncResult.AsyncState;
                }
            }

            public WaitHandle AsyncWaitHandle
            {
                get
                {
                    return m_internalAsyncResult.AsyncWaitHandle;
                }
            }

            public Boolean CompletedSynchronously
            {
                get
                {
                    return m_internalAsyncResult.CompletedSynchronously;
                }
            }

            public Boolean IsCompleted
            {
                get
                {
                    return m_internalAsyncResult.IsCompleted;
                }
            }
        }
    }
}
