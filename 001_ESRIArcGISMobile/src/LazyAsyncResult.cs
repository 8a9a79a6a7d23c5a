using System;
using System.Threading;

namespace ESRI.ArcGIS.Mobile
{
    internal class LazyAsyncResult<T> : IAsyncResult, IDisposable
    {
    #region members

    protected AsyncCallback _asyncCallback;		// User supplied Async callback, invoked when an async request completed. 
    private ManualResetEvent _event;                // Async task completion wait handle. 
    private int _intCompleted;						// If 1, the operation has completed.	
    private int _disposed;                          // If 1, the result has been disposed. 
    #endregion

    #region Construct
    public LazyAsyncResult(AsyncCallback userCallBack, object userState)
    {
        AsyncState = userState;
        _asyncCallback = userCallBack;
        CompletedSynchronously = false;
    }
    ~LazyAsyncResult()
    {
        Dispose(false);
    }
    #endregion

    #region IDisposable Members

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Marks the result as disposed.
    /// </summary>
    protected virtual void Dispose(bool diposing)
    {
        // Only sets the flag, which turns later Complete calls into no-ops. It raises no callback
        // and signals nothing.
        Interlocked.Exchange(ref _disposed, 1);
    }
    #endregion

    public void Complete(bool asyncCompletion)
    {
        // CompareExchange with 1 and 1 reads the flag atomically without changing it.
        if (Interlocked.CompareExchange(ref _disposed, 1, 1) == 1)
            return;

        // Set the internal completion wait queue.                           
        CompletedSynchronously = !asyncCompletion;
        // The flag is set before the event and the callback, so IsCompleted is already true inside
        // the callback.
        Interlocked.Exchange(ref _intCompleted, 1);

        // Set the async completion wait handle.
        if (_event != null)
            _event.Set();

        // Invoke the user's callback
        InvokeCallback();
    }

    /// <summary>
    /// Completes the task.
    /// </summary>
    public void Complete()
    {
        // This overload counts as an asynchronous completion, so CompletedSynchronously is false.
        Complete(true);
    }

    /// <summary>
    /// Completes the async task.
    /// </summary>
    public void Complete(bool asyncCompletion, T result)
    {
        if (Interlocked.CompareExchange(ref _disposed, 1, 1) == 1)
            return;

        // Set the internal completion wait queue.                           
        CompletedSynchronously = !asyncCompletion;
        // The result is stored before the flag, so a waiter that sees the flag also sees it.
        Result = result;
        Interlocked.Exchange(ref _intCompleted, 1);

        // Set the async completion wait handle.
        if (_event != null)
            _event.Set();

        // Invoke the user's callback
        InvokeCallback();
    }

    
    /// <summary>
    /// Waits for the async notification task to be completed.
    /// </summary>
    public T WaitForCompletion()
    {
        // Wait for the task to come to an end. 
        if (_intCompleted == 0)                                              
            AsyncWaitHandle.WaitOne();
        return Result;
    }

    /// <summary>
    /// The callback runs on whichever thread calls Complete.
    /// </summary>
    public void InvokeCallback()
    {
        // Invoke the user's callback
        if (_asyncCallback != null)
                _asyncCallback(this);
    }

    public object AsyncState { get; protected set; }

    public WaitHandle AsyncWaitHandle
    {
        // Done on demand since we create a kernel synchronization object. 
        get
        {
            // The event is created lazily. The CompareExchange keeps a single instance when
            // threads race, and the losing event is closed.
            if (_event == null)
            {
                ManualResetEvent mre = new ManualResetEvent(false);

                // Race conditions so do the interlock check to make sure we only do one assignment
                // and close any handle we didn't use
                ManualResetEvent mreTemp = Interlocked.CompareExchange(ref _event, mre, null);
                if (mreTemp != null)
                    mre.Close();
            }

            // If the operation has already completed, the event needs to be signalled.
            if (1 == Interlocked.CompareExchange(ref _intCompleted, 1, 1))
                _event.Set();

            return _event;
        }
    }

    public bool CompletedSynchronously { get; private set; }

    public bool IsCompleted
    {
        // Done by us.
        get { return _intCompleted == 1; }
    }

    public T Result { get; set; }
}
}
