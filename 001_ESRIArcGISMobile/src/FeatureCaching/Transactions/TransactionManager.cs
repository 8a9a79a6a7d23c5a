/*
 * Runs queued transaction callbacks one at a time, in FIFO order, on a single background thread
 * started by the constructor. Callers add work through EnqueueTransaction; the worker calls each
 * callback with false, while callbacks that can no longer run on the worker are called with true
 * instead. When the queue is empty, the worker flushes the native cache and sleeps until woken.
 * Dispose stops the worker, then runs any remaining callbacks on the disposing thread.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Transactions
{
    /// <summary>
    /// Encapsulates all the details associated with transactions management
    /// </summary>
    internal class TransactionManager : IDisposable
    {
        /// <summary>
        /// Set by each enqueue and by Dispose to wake the idle worker; being auto-reset, several
        /// enqueues during one callback give one wake-up, which is enough because the worker
        /// empties the queue before waiting again.
        /// </summary>
        private AutoResetEvent _startProcessingSync = new AutoResetEvent(false);
        private IntPtr _cacheHandle;
        private volatile bool _stopTransactionsThread;
        private Thread _transactionsThread;
        private Queue<TransactionCallbackDelegate> _pendingTransactions = new Queue<TransactionCallbackDelegate>();
        /// <summary>
        /// Serves as a lock around the queue: it starts signaled, WaitOne takes it and Set releases
        /// it.
        /// </summary>
        private AutoResetEvent _pendingTransactionsSync = new AutoResetEvent(true);

        public TransactionManager(IntPtr cacheHandle)
        {
            _cacheHandle = cacheHandle;
            _stopTransactionsThread = false;
            _transactionsThread = new Thread(ProcessTransactions);
            _transactionsThread.IsBackground = true;
            _transactionsThread.Name = "MobileService Transactions Thread";
            _transactionsThread.Start();
        }

        internal void EnqueueTransaction(TransactionCallbackDelegate transactionCallback)
        {
            // Once Dispose has cleared the thread, callbacks are called at once on the caller with
            // true.
            if (_transactionsThread == null)
            {
                transactionCallback(true);
                return;
            }

            bool enqueued = false;
            _pendingTransactionsSync.WaitOne();
            try
            {
                // Checked again under the lock because Dispose clears the thread before taking the
                // lock to drain; this way every callback is either drained by Dispose or called
                // here with true.
                if (_transactionsThread != null)
                {
                    _pendingTransactions.Enqueue(transactionCallback);
                    _startProcessingSync.Set();
                    enqueued = true;
                }
            }
            finally
            {
                _pendingTransactionsSync.Set();
            }
            // Called after the lock is released, so the callback does not hold the queue lock.
            if (!enqueued)
                transactionCallback(true);
        }

        private TransactionCallbackDelegate NextTransactionToProcess()
        {
            // Caller must hold the queue lock; an empty queue gives null.
            if (_pendingTransactions.Count > 0)
            {
                return _pendingTransactions.Dequeue();
            }
            return null;
        }

        /// <summary>
        /// This method runs in a thread, and processes the transaction entries in the queue.  
        /// </summary>
        private void ProcessTransactions()
        {
            try
            {
                while (!_stopTransactionsThread)
                {
                    _pendingTransactionsSync.WaitOne();
                    TransactionCallbackDelegate callback;
                    try
                    {
                        callback = NextTransactionToProcess();
                    }
                    finally
                    {
                        _pendingTransactionsSync.Set();
                    }
                    // Empty queue: flush through the native handle, then block until an enqueue or
                    // Dispose signals.
                    if (callback == null)
                    {
                        FlushCacheData();
                        _startProcessingSync.WaitOne();
                    }
                    else
                    {
                        // Called outside the lock so other threads can keep queuing while this
                        // transaction runs.
                        callback(false);
                    }
                }
            }
            catch (ThreadAbortException)
            {
            }
        }
        private void FlushCacheData()
        {
            NativeMethods.MobileCache_Flush(_cacheHandle);
        }


        /// <summary>
        /// True when the current thread is not the transactions thread.
        /// </summary>
        public bool InvokeRequired
        {
            get
            {
                return Thread.CurrentThread != _transactionsThread;
            }
        }

        /// <summary>
        /// Free the worker thread and cache handlers
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;

            if (_transactionsThread == null)
                return;

            _stopTransactionsThread = true;
            _startProcessingSync.Set();

            // When Dispose runs on the worker itself, for example from inside a callback, Join
            // would never return, so it is skipped.
            if (InvokeRequired)
            {
                _transactionsThread.Join();
            }

            _transactionsThread = null;

            // Callbacks still queued after the worker stops are called here on the disposing thread,
            // each with true so that it aborts, in queue order.
            _pendingTransactionsSync.WaitOne();
            try
            {
                TransactionCallbackDelegate callback = NextTransactionToProcess();
                while (callback != null)
                {
                    callback(true);
                    callback = NextTransactionToProcess();
                }
            }
            finally
            {
                _pendingTransactionsSync.Set();
            }
            // Closed only after the drain, since the drain still uses the queue lock.
            _pendingTransactionsSync.Close();
            _startProcessingSync.Close();
        }

        #region " IDisposable Support "
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

}
