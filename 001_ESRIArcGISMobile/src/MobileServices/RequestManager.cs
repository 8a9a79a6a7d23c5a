/*
 * Queues requests for a mobile service and runs them from one background dispatcher thread,
 * keeping no more than a configured number in progress at once. Callers push requests onto a stack
 * under a shared lock and signal an auto-reset event. The dispatcher pops the newest request that
 * does not conflict with one already in progress, records it as processing and starts it
 * asynchronously. A completion removes the request and signals again so the freed slot is filled.
 * The service is told when a busy period starts and ends, and Dispose stops the thread before
 * closing the event.
 */
using System;
using System.Threading;
using System.Collections.Generic;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Manages the requests sent to SOE's mobile service.
    /// </summary>
    [Obsolete()]
    [EditorBrowsable(EditorBrowsableState.Never)]
    public sealed class RequestManager
    {
        #region Class Members

        /// <summary>
        /// Wakes the dispatcher thread when a request is added, when one completes, or when
        /// dispatching stops; being auto-reset, each Set releases one wait.
        /// </summary>
        private AutoResetEvent m_startProcessingRequests = new AutoResetEvent(false);
        /// <summary>
        /// A stack, so the most recently added request is tried first; AddRequestRange reverses its
        /// input to counter this.
        /// </summary>
        private Stack<Request> m_pendingRequests = new Stack<Request>();
        /// <summary>
        /// Guards both the pending stack and the processing list.
        /// </summary>
        private object m_pendingRequestSync = new object();
        private MobileService m_mobileService;
        /// <summary>
        /// Volatile so the dispatcher loop sees a stop requested from another thread.
        /// </summary>
        private volatile bool m_stopRequestThread;
        private Thread m_requestThread;
        /// <summary>
        /// Kept between 1 and 5 by NumberOfSimultaneousRequest, matching the processing list's
        /// initial capacity of 5.
        /// </summary>
        private int m_numberOfSimultaneousRequests = 1;
        private bool m_disposed;
        private List<Request> m_processingRequests = new List<Request>(5);

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="RequestManager"/> class.
        /// </summary>
        /// <param name="mobileService">The associated <see cref="MobileService"/>.</param>
        public RequestManager(MobileService mobileService)
        {
            this.m_mobileService = mobileService;
        }

        #endregion

        #region Methods
        internal void Dispose()
        {
            // A second call returns here; the flag also makes OnRequestCompleted ignore
            // completions that arrive afterwards.
            if (m_disposed) 
                return;
            
            m_disposed = true;

            StopDispatching();
            m_startProcessingRequests.Close();
        }

        /// <summary>
        /// Starts running a request thread.
        /// </summary>
        public void StartDispatching()
        {
            // run the synchronize thread
            if (this.m_requestThread != null)
                return;
            
            this.m_stopRequestThread = false;
            this.m_requestThread = new Thread(new ThreadStart(ProcessRequests));
            this.m_requestThread.IsBackground = true;
            this.m_requestThread.Name = "MobileService Synchronization";
            // A new thread reports Normal priority before it starts, so this lowers it one step to
            // BelowNormal.
            this.m_requestThread.Priority = this.m_requestThread.Priority - 1;
            this.m_requestThread.Start();
        }

        /// <summary>
        /// Stops running the currently running request thread.
        /// </summary>
        public void StopDispatching()
        {
            // stop a synchronize thread
            if (this.m_requestThread == null)
                return;

            // The flag must be set before the event so the woken thread sees it and leaves its
            // loop.
            this.m_stopRequestThread = true;
            this.m_startProcessingRequests.Set();
            // Only a different thread joins; the dispatcher joining itself would never return.
            if (this.InvokeRequired)
                this.m_requestThread.Join();

            this.m_requestThread = null;
        }

        internal static int FeatureCountThreshold
        {
            get
            {
                return 10000; 
            }
        }

        /// <summary>
        /// Inputs below 10000 ids are returned unchanged as a single group; larger ones are cut
        /// into new lists of 9999 ids each because the check fires at 9999. For example, 25000 ids
        /// give groups of 9999, 9999 and 5002, and exactly 10000 ids give 9999 and 1.
        /// </summary>
        internal static List<ICollection<int>> ComputeFidListGroups(ICollection<int> fidList)
        {
            List<ICollection<int>> listGroups = new List<ICollection<int>>();
            if (fidList.Count < FeatureCountThreshold)
            {
                listGroups.Add(fidList);
                return listGroups;
            }
            List<int> processingFidList = new List<int>();
            foreach (int fid in fidList)
            {
                processingFidList.Add(fid);
                if (processingFidList.Count >= FeatureCountThreshold - 1)
                {
                    listGroups.Add(processingFidList);
                    processingFidList = new List<int>();
                }
            }
            if (processingFidList.Count > 0)
                listGroups.Add(processingFidList);

            return listGroups;
        }

        #endregion

        #region Properties

        private bool InvokeRequired
        {
            // Also true when no dispatcher thread exists, since the field is then null.
            get { return (Thread.CurrentThread != this.m_requestThread); }
        }

        /// <summary>
        /// Gets or sets the number of simultaneous <see cref="Request"/>.
        /// </summary>
        public int NumberOfSimultaneousRequest
        {
            get { return m_numberOfSimultaneousRequests; }
            set
            {
                // Accepts only 1 through 5.
                if (value < 1 || value > 5)
                    throw new ArgumentOutOfRangeException("value");
                m_numberOfSimultaneousRequests = value;
            }
        }

        #endregion

        #region Request Related Methods

        /// <summary>
        /// Gets the list of pending <see cref="Request" />.
        /// </summary>
        /// <returns>A list of <see cref="Request"/>.</returns>
        public IList<Request> GetPendingRequests()
        {
            List<Request> requestList = new List<Request>();
            lock (this.m_pendingRequestSync)
            {
                // Snapshot taken under the lock: in-progress requests first, then pending ones in
                // the order they would be popped, newest first.
                requestList.AddRange(this.m_processingRequests);
                requestList.AddRange(this.m_pendingRequests);
            }

            return requestList;
        }

        /// <summary>
        /// Cancels all the pending requests.
        /// </summary>
        public void CancelAsyncRequests()
        {
            lock (this.m_pendingRequestSync)
            {
                // Works on an array copy so the loop is unaffected if the list changes while
                // requests are cancelled.
                Request[] requestArray = this.m_processingRequests.ToArray();
                foreach (Request request in requestArray)
                    request.OnCancel();
                // The connection is aborted between cancelling in-progress requests and draining
                // the pending stack.
                this.m_mobileService.ServiceConnection.Abort();
                while (this.m_pendingRequests.Count > 0)
                {
                    Request request = this.m_pendingRequests.Pop();
                    request.OnCancel();
                }
            }
        }

        /// <summary>
        /// Pops requests until it finds one with no conflict, or the stack runs out and null is
        /// returned. Two slice requests conflict only when they target the same layer; any two
        /// PostFeaturesRequest objects always conflict. Skipped requests are pushed back
        /// afterwards. Example: with A on layer L above B, and a request on L in progress, A is set
        /// aside, B is chosen and A returns to the top.
        /// </summary>
        private Request NextRequestToProcess()
        {
            Request nextRequest = null;
            lock (this.m_pendingRequestSync)
            {
                List<Request> requestConflict = new List<Request>();
                do
                {
                    if (this.m_pendingRequests.Count == 0)
                        break;

                    Request request = this.m_pendingRequests.Pop();
                    SingleLayerRequest sliceRequest = request as SingleLayerRequest;
                    PostFeaturesRequest postFeaturesRequest = request as PostFeaturesRequest;
                    nextRequest = request;
                    // There is a previous request - check if it is slice
                    foreach (Request prevRequest in this.m_processingRequests)
                    {
                        // We can send two different SliceRequests simultenously, as we provide ‘GET’-like methods for SOE
                        SingleLayerRequest sliceRequestToCheck = prevRequest as SingleLayerRequest;
                        if (sliceRequestToCheck != null && sliceRequest != null)
                        {
                            // The requests are Slice, but regard different ILayers
                            if (sliceRequestToCheck.Layer != sliceRequest.Layer)
                                continue;

                            nextRequest = null;
                            requestConflict.Add(sliceRequest as Request);
                            break;
                        }
                        // These are two simultaneous GetUpdates used for PostFeatures
                        PostFeaturesRequest postFeaturesRequestToCheck = prevRequest as PostFeaturesRequest;
                        if (postFeaturesRequestToCheck != null && postFeaturesRequest != null)
                        {
                            nextRequest = null;
                            requestConflict.Add(postFeaturesRequest as Request);
                            break;
                        }
                    }
                } while (nextRequest == null);

                // Returning in the FILO fashion
                for (int i = requestConflict.Count - 1; i >= 0; i--)
                {
                    this.m_pendingRequests.Push(requestConflict[i]);
                }
            }

            if (nextRequest != null)
            {
                // Recording it as processing makes the count limit and later conflict checks
                // account for it.
                lock (this.m_pendingRequestSync)
                    m_processingRequests.Add(nextRequest);
            }

            return nextRequest;
        }

        private void ProcessRequests()
        {
            bool processing = false;
            Request request = null;
            while (!this.m_stopRequestThread)
            {
                // At the limit no request is fetched, so request stays null and the thread waits
                // for a completion to signal.
                if (this.m_processingRequests.Count < m_numberOfSimultaneousRequests)
                {
                    request = NextRequestToProcess();
                }

                if (request == null)
                {
                    // Raises the finished event only on the transition from busy to fully idle.
                    if (processing == true && m_processingRequests.Count == 0)
                    {
                        processing = false;
                        m_mobileService.OnRequestsProcessingFinished(EventArgs.Empty);
                    }

                    // Blocks until AddRequest, AddRequestRange, a completion or StopDispatching
                    // sets the event.
                    m_startProcessingRequests.WaitOne();
                }
                else
                {
                    if (processing == false)
                    {
                        m_mobileService.OnRequestsProcessingStarted(EventArgs.Empty);
                        processing = true;
                    }

                    // Returns without waiting for the request; it stays in the processing list
                    // until OnRequestCompleted removes it.
                    request.ExecuteAsync();
                    request = null;
                }
            }
        }

        internal void OnRequestProgressChanged(RequestProgressChangedEventArgs args)
        {
            m_mobileService.OnRequestProgressChanged(args);
        }

        internal void OnRequestCompleted(RequestCompletedEventArgs args)
        {
            // After Dispose the event is closed, so late completions are dropped here before it
            // would be set.
            if (m_disposed)
                return;

            lock(m_pendingRequestSync)
            {
                m_processingRequests.Remove(args.Request);
            }
            m_mobileService.OnRequestCompleted(args);
            // Wakes the dispatcher so the freed slot can be filled.
            this.m_startProcessingRequests.Set();
        }

        internal Request AddRequest(Request request)
        {
            lock (this.m_pendingRequestSync)
            {
                // Returns null for a request already pending; requests in progress are not
                // checked.
                if (this.m_pendingRequests.Contains(request))
                    return null;
                    
                this.m_pendingRequests.Push(request);
                this.m_startProcessingRequests.Set();    
            }

            return request;
        }

        internal IList<Request> AddRequestRange(List<Request> newRequests)
        {
            // Null or empty input comes back as is, without waking the dispatcher.
            if (newRequests == null || newRequests.Count == 0)
                return newRequests;

            lock (this.m_pendingRequestSync)
            {
                // Reverses the caller's list in place so the first request ends on top; the
                // returned list is in this reversed order.
                newRequests.Reverse(); // To keep the order of requests
                foreach (Request request in newRequests)
                {
                    this.m_pendingRequests.Push(request);
                }
                m_startProcessingRequests.Set();
            }

            return newRequests;
        }
        #endregion
    }
}
