/*
 * Downloads map tiles over HTTP on a single background worker thread fed by a queue. SubmitRequest
 * queues a tile unless the same request is already queued or in progress, then wakes the worker.
 * The worker takes one request at a time and may retry it when the exception-handler callback asks
 * for that. It reports failures through the error callback and passes the image bytes to the
 * retrieved callback on a thread-pool thread. Once more than three errors have been counted since
 * Start or Continue the service pauses itself. Start must run before anything is submitted, and
 * Stop clears the callbacks and the queue and releases the worker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.IO;
using ESRI.ArcGIS.Mobile.JsonSerializer;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using static ESRI.ArcGIS.Mobile.DataProducts.RasterData.TileEngine;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices
{
    /// <summary>
    /// Represents a TileRequestService 
    /// </summary>
    internal class TileRequestService
    {
        /// <summary>
        /// Pending requests, accessed only under _requestLock; a new queue is created by each
        /// Start.
        /// </summary>
        private Queue<TileRequest> _requests;
        private object _requestLock;
        /// <summary>
        /// Request the worker is downloading; RequestTile reads it under the lock to skip
        /// duplicates.
        /// </summary>
        private TileRequest _currentRequest;
        private Thread _requestThread;
        /// <summary>
        /// Auto-reset signal that wakes the worker while it waits on an empty queue; set by
        /// RequestTile, Pause and Stop.
        /// </summary>
        private AutoResetEvent _processRequestSync;
        /// <summary>
        /// Manual-reset gate, open while not paused; the worker waits on it at the top of every
        /// loop.
        /// </summary>
        private ManualResetEvent _pauseProcessRequestSync;
        /// <summary>
        /// The active callbacks are set to null by Stop, so later results and errors are dropped.
        /// </summary>
        private RequestErrorDelegate _requesterrorCallBack;
        private TileRetrievedDelegate _retrievedCallBack;
        private RequestExceptionHandlerDelegate _exceptionHandlerCallBack;
        /// <summary>
        /// The constructor arguments are kept here so that Start can put the active callbacks back
        /// after a Stop.
        /// </summary>
        private readonly RequestErrorDelegate _initialRequestErrorCallBack;
        private readonly TileRetrievedDelegate _initialRetrievedCallBack;
        private readonly RequestExceptionHandlerDelegate _initialExceptionHandlerCallBack;
        /// <summary>
        /// Errors counted since the last Start or Continue; a value above 3 pauses the service.
        /// </summary>
        private int _numberOfTileRequestErrors;
        private bool _isStarted;
        /// <summary>
        /// Checked by the worker at the top of its loop and before each HTTP attempt.
        /// </summary>
        private bool _stopThread;

        /// <summary>
        /// Receives the tile index and the raw bytes of the response body.
        /// </summary>
        internal delegate void TileRetrievedDelegate(TileIndex tileIndex, byte[] tileImageData);
        /// <summary>
        /// Return true to retry the same request, for example after refreshing a token; at most
        /// three attempts are made per tile.
        /// </summary>
        internal delegate bool RequestExceptionHandlerDelegate(TokenCredentialException ex);

        /// <summary>
        /// Only stores the callbacks; the queue, the lock and the events are created by Start.
        /// </summary>
        internal TileRequestService(RequestErrorDelegate requesterrorCallBack,
            TileRetrievedDelegate retrievedCallBack, RequestExceptionHandlerDelegate exceptionHandlercallBack)
        {
            _requesterrorCallBack = requesterrorCallBack;
            _retrievedCallBack = retrievedCallBack;
            _exceptionHandlerCallBack = exceptionHandlercallBack;
            _initialRequestErrorCallBack = requesterrorCallBack;
            _initialRetrievedCallBack = retrievedCallBack;
            _initialExceptionHandlerCallBack = exceptionHandlercallBack;
        }

        /// <summary>
        /// Start Tile Request Service
        /// </summary>
        public void Start()
        {
            // A second Start while running is ignored.
            if (!_isStarted)
            {
                _stopThread = false;
                _requesterrorCallBack = _initialRequestErrorCallBack;
                _retrievedCallBack = _initialRetrievedCallBack;
                _exceptionHandlerCallBack = _initialExceptionHandlerCallBack;
                _numberOfTileRequestErrors = 0;
                _isStarted = true;
                // New queue, lock and events on every start; the pause gate starts open so the
                // worker can run at once.
                _requests = new Queue<TileRequest>();
                _requestLock = new object();
                _processRequestSync = new AutoResetEvent(false);
                _pauseProcessRequestSync = new ManualResetEvent(true);

                _requestThread = new Thread(new ThreadStart(ProcessRequests));
                _requestThread.Name = "Request Tiles";
                // A background thread does not keep the process alive.
                _requestThread.IsBackground = true;
                _requestThread.Start();
            }
        }

        /// <summary>
        /// Stop Tile Request service  
        /// </summary>
        public void Stop()
        {
            _isStarted = false;
            // Callbacks are cleared first, so downloads still in progress report nothing.
            _retrievedCallBack = null;
            _requesterrorCallBack = null;
            _exceptionHandlerCallBack = null;
            CancelPendingRequests();
            _stopThread = true;
            if (_requestThread != null)
            {
                // Setting both events wakes the worker wherever it is waiting, so it sees the stop
                // flag and leaves its loop.
                _processRequestSync.Set();
                _pauseProcessRequestSync.Set();
                _requestThread = null;
            }
            if (_pauseProcessRequestSync != null)
            {
                _pauseProcessRequestSync.Close();
            }
            if (_processRequestSync != null)
            {
                _processRequestSync.Close();
            }
        }

        /// <summary>
        /// Pause Tile Request service
        /// </summary>
        public void Pause()
        {
            if (!IsPaused)
            {
                IsPaused = true;
                // Closing the gate stops the worker at the top of its next loop.
                _pauseProcessRequestSync.Reset();
                // Wakes a worker waiting for work, so it loops back and blocks on the closed gate.
                _processRequestSync.Set();
            }
        }

        /// <summary>
        /// Continue Tile Request service
        /// </summary>
        public void Continue()
        {
            if (IsPaused)
            {
                IsPaused = false;
                // Resets the error count, so a resumed service gets three more errors before
                // pausing again.
                _numberOfTileRequestErrors = 0;
                _pauseProcessRequestSync.Set();
            }
        }

        /// <summary>
        /// Cancel Pending Requests to request tiles.
        /// </summary>
        public void CancelPendingRequests()
        {
            // Before the first Start no queue exists, so there is nothing to clear.
            if (_requests == null) return;
            lock (_requestLock)
            {
                _requests.Clear();
            }
        }

        public bool IsPaused { get; private set; }

        private void RaiseException(TileIndex tileIndex, Exception ex)
        {
            // Null after Stop, so errors raised during shutdown are dropped.
            if (_requesterrorCallBack != null)
            {
                _requesterrorCallBack(new TileMapLayerErrorEventArgs(ex,tileIndex));
            }
        }

        public NetworkCredential NetworkCredential { get; set; }

        private void ProcessRequests()
        {
            try
            {
                while (true)
                {
                    if (_stopThread) break;
                    // Blocks here for as long as the service is paused.
                    _pauseProcessRequestSync.WaitOne();

                    // Counts retries of this one tile that the exception handler asked for.
                    int numTries = 0;
                    _currentRequest = null;

                    lock (_requestLock)
                    {
                        if (_requests.Count > 0)
                        {
                            _currentRequest = _requests.Dequeue();
                        }
                    }

                    if (_currentRequest == null)
                    {
                        // With an empty queue the worker sleeps until it is signalled, then
                        // rechecks the stop flag and the pause gate.
                        _processRequestSync.WaitOne();
                    }
                    else
                    {
                        try
                        {
                            WebResponse response = null;
                            while (true)
                            {
                                if (_stopThread) break;

                                HttpWebRequest request = (HttpWebRequest)HttpWebRequest.Create(_currentRequest.RequestUrl);

                                // 60 seconds, in milliseconds.
                                request.Timeout = 60 * 1000;
                                request.Credentials = NetworkCredential;
                                request.UserAgent = "ArcGIS Mobile Client";
                                request.KeepAlive = true;
                                try
                                {
                                    response = request.GetResponse();
                                    break;
                                }
                                catch (WebException ex)
                                {
                                    var exWebResponse = ex.Response as HttpWebResponse;
                                    // No HTTP response, as with a timeout or a name-resolution
                                    // failure: one error is counted and reported, and the tile is
                                    // dropped.
                                    if (exWebResponse == null)
                                    {
                                        _numberOfTileRequestErrors++;
                                        RaiseException(_currentRequest.TileIndex, ex);
                                        if (_numberOfTileRequestErrors > 3)
                                        {
                                            Pause();
                                        }
                                        break;
                                    }
                                    int statusCode = (int)exWebResponse.StatusCode;
                                    exWebResponse.Close();
                                    var handleEx = new TokenCredentialException(ex.Message, statusCode, ex.InnerException);
                                    // A true result retries: attempts two and three follow, and
                                    // after a third handled failure the tile is dropped, one error
                                    // is counted and nothing is reported.
                                    if (_exceptionHandlerCallBack(handleEx))
                                    {
                                        numTries++;
                                        if (numTries > 2)
                                        {
                                            _numberOfTileRequestErrors++;
                                            break;
                                        }
                                        continue;
                                    }
                                    // A declined error is counted but reported only when it pushes
                                    // the count above 3, which also pauses the service.
                                    _numberOfTileRequestErrors++;
                                    if (_numberOfTileRequestErrors > 3)
                                    {
                                        RaiseException(_currentRequest.TileIndex, handleEx);
                                        Pause();
                                    }
                                    break;
                                }
                            }

                            // Null when the loop ended because of stop or an error, so nothing is
                            // delivered.
                            if (response != null)
                            {
                                try
                                {
                                    // A text/plain body carries a JSON error instead of an image;
                                    // a text body without "error" is dropped without any callback.
                                    if (response.ContentType.IndexOf("text/plain;") >= 0)
                                    {
                                        using (StreamReader sr = new StreamReader(response.GetResponseStream()))
                                        {
                                            String readJSon = sr.ReadToEnd();
                                            if (readJSon.IndexOf("error") > 0)
                                            {
                                                var serializer = new JavaScriptSerializer();
                                                var jsonException = serializer.Deserialize<JsonException>(readJSon);
                                                // Code 400 is reported as a token error with code
                                                // 499, code 498 passes through with its message, and
                                                // other codes become a ProtocolError WebException
                                                // that carries the response.
                                                if (jsonException.Error.Code == 400)
                                                {
                                                    RaiseException(
                                                        _currentRequest.TileIndex,
                                                        new TokenCredentialException("Token Required", 499));
                                                }
                                                else if (jsonException.Error.Code == 498)
                                                {
                                                    RaiseException(
                                                        _currentRequest.TileIndex,
                                                        new TokenCredentialException(jsonException.Error.Message, jsonException.Error.Code));
                                                }
                                                else
                                                {
                                                    RaiseException(
                                                        _currentRequest.TileIndex,
                                                        new WebException(
                                                            jsonException.Error.Message,
                                                            null,
                                                            WebExceptionStatus.ProtocolError,
                                                            response));
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        using (Stream stream = response.GetResponseStream())
                                        {
                                            // Read data and post it as a callback
                                            byte[] data = ReadData(stream);
                                            // Delivered on a thread-pool thread so a slow callback
                                            // does not hold up downloads; the index and bytes are
                                            // packed into an object array that OnTileRetreived
                                            // unpacks.
                                            ThreadPool.QueueUserWorkItem(OnTileRetreived, new object[] { _currentRequest.TileIndex, data });
                                        }
                                    }
                                }
                                finally
                                {
                                    // Closed in every case, including when the error body fails to
                                    // parse.
                                    response.Close();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Any other failure, such as an error body that does not parse, drops
                            // the tile like a connection-level failure, so the worker goes on
                            // serving the queue.
                            _numberOfTileRequestErrors++;
                            RaiseException(_currentRequest.TileIndex, ex);
                            if (_numberOfTileRequestErrors > 3)
                            {
                                Pause();
                            }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        private void OnTileRetreived(object state)
        {
            // The callback is checked when the work item runs, so tiles finishing after Stop are
            // dropped.
            var message = state as object[];
            if (_retrievedCallBack != null)
                _retrievedCallBack((TileIndex)message[0], (byte[])message[1]);
        }

        /// <summary>
        /// Copies the stream in 4 KB chunks into a buffer that starts at 64 KB and grows as needed;
        /// ToArray returns exactly the bytes read.
        /// </summary>
        private static byte[] ReadData(Stream stream)
        {
            const int defaultInitialSize = 4096 * 16;
            const int bufferSize = 4096;
            using (MemoryStream ms = new MemoryStream(defaultInitialSize))
            {
                byte[] buffer = new byte[bufferSize];
                int read;
                while ((read = stream.Read(buffer, 0, buffer.Length)) > 0)
                    ms.Write(buffer, 0, read);
                return ms.ToArray();
            }
        }

        private void RequestTile(TileRequest tileRequest)
        {
            lock (_requestLock)
            {
                // Duplicates are found with TileRequest.Equals, against both the request in
                // progress and each queued one, all under the same lock the worker uses.
                if ((_currentRequest != null) && _currentRequest.Equals(tileRequest))
                {
                    return; // Already downloading this
                }
                foreach (TileRequest item in _requests)
                {
                    if (item.Equals(tileRequest))
                    {
                        return; // Already in the queue
                    }
                }
                _requests.Enqueue(tileRequest);
            }

            // Signalled after the lock is released; an auto-reset event keeps one pending signal
            // even if the worker is busy.
            _processRequestSync.Set();
        }

        internal void SubmitRequest(TileIndex tileIndex, string tileUrl)
        {
            // Before Start, and after Stop, requests are ignored rather than queued.
            if (!_isStarted) return;
            TileRequest tileRequest = new TileRequest(tileIndex, tileUrl);
            RequestTile(tileRequest);
        }
    }
}
