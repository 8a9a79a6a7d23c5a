/*
 * Starts Task objects on a TaskScheduler that is fixed when the factory is built, with overloads
 * that add a CancellationToken and TaskCreationOptions. CancellationToken here is a class of its
 * own. Cancel sets a flag under a lock and signals a ManualResetEvent if one exists. WaitHandle
 * creates that event lazily in the current state, and Dispose closes it.
 */
using System;
using System.Threading;

namespace SELVEREN.Common.Tasks
{
    public class TaskFactory
    {
        private readonly TaskScheduler _scheduler;

        public TaskFactory()
        {
            // Captures TaskScheduler.Current once, at construction; tasks started later use this
            // scheduler wherever StartNew is called from.
            _scheduler = TaskScheduler.Current;
        }

        public TaskFactory(TaskScheduler scheduler)
        {
            if (scheduler == null)
            {
                throw new ArgumentNullException("scheduler");
            }
            _scheduler = scheduler;
        }

        public Task StartNew(Action action)
        {
            if (action == null)
            {
                throw new ArgumentNullException("action");
            }
            // Each overload creates the task and starts it immediately, so the returned task has
            // already been handed to the scheduler.
            var task = new Task(action);
            task.Start(_scheduler);
            return task;
        }

        public Task StartNew(Action action, CancellationToken cancellationToken)
        {
            if (action == null)
            {
                throw new ArgumentNullException("action");
            }
            // CancellationToken is a class in this namespace, so it can be null and is checked the
            // same way as action.
            if (cancellationToken == null)
            {
                throw new ArgumentNullException("cancellationToken");
            }
            var task = new Task(action, cancellationToken);
            task.Start(_scheduler);
            return task;
        }

        public Task StartNew(Action action, CancellationToken cancellationToken, TaskCreationOptions taskCreationOptions)
        {
            if (action == null)
            {
                throw new ArgumentNullException("action");
            }
            if (cancellationToken == null)
            {
                throw new ArgumentNullException("cancellationToken");
            }
            var task = new Task(action, cancellationToken, taskCreationOptions);
            task.Start(_scheduler);
            return task;
        }

        public Task StartNew(Action action, TaskCreationOptions taskCreationOptions)
        {
            if (action == null)
            {
                throw new ArgumentNullException("action");
            }
            var task = new Task(action, taskCreationOptions);
            task.Start(_scheduler);
            return task;
        }
    }

    public class CancellationToken : IDisposable
    {
        /// <summary>
        /// Guards the flag, the handle and _disposed, so Cancel and WaitHandle cannot interleave.
        /// </summary>
        private readonly object _handleLock = new object();
        private bool _disposed;
        private ManualResetEvent _handle;
        private bool _isCancellationRequested;

        public bool IsCancellationRequested
        {
            get
            {
                bool isCancellationRequested;
                lock (_handleLock)
                {
                    isCancellationRequested = _isCancellationRequested;
                }
                return isCancellationRequested;
            }
        }

        public WaitHandle WaitHandle
        {
            get
            {
                WaitHandle waitHandle;
                lock (_handleLock)
                {
                    if (_disposed)
                    {
                        throw new ObjectDisposedException(GetType().FullName);
                    }
                    // The event is created on first request and set to the current flag, so a
                    // handle obtained after Cancel is already signalled. The nested
                    // IsCancellationRequested lock uses the same monitor and simply re-enters it.
                    waitHandle = _handle ?? (_handle = new ManualResetEvent(IsCancellationRequested));
                }
                return waitHandle;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public void Cancel()
        {
            lock (_handleLock)
            {
                if (_disposed)
                {
                    throw new ObjectDisposedException(GetType().FullName);
                }
                // The flag and the signal are set under the same lock that creates the handle, so
                // a waiter never gets an unsignalled handle after cancellation.
                _isCancellationRequested = true;
                if (_handle != null)
                {
                    _handle.Set();
                }
            }
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                lock (_handleLock)
                {
                    if (_handle != null)
                    {
                        _handle.Close();
                    }
                    // After disposal, WaitHandle and Cancel throw ObjectDisposedException, while
                    // IsCancellationRequested and ThrowIfCancellationRequested keep working.
                    _disposed = true;
                }
            }
        }

        public void ThrowIfCancellationRequested()
        {
            lock (_handleLock)
            {
                if (_isCancellationRequested)
                {
                    throw new OperationCancelledException(this);
                }
            }
        }
    }
}
