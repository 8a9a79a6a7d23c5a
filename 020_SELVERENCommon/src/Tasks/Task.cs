using System;
using System.Threading;

namespace SELVEREN.Common.Tasks
{
    /// <summary>
    /// Represents an asynchronous operation.
    /// </summary>
    public class Task : IAsyncResult, IDisposable
    {
        #region Fields (7)

        private readonly Action _action;
        private readonly CancellationToken _cancellationToken;
        /// <summary>
        /// _handleLock guards _disposed, _handle and _isCompleted; _statusLock guards _status.
        /// Execute takes _statusLock and then _handleLock, so any code that takes both must keep
        /// that order to avoid deadlock.
        /// </summary>
        private readonly object _handleLock = new object();
        private readonly object _statusLock = new object();
        private bool _disposed;
        private ManualResetEvent _handle;
        private bool _isCompleted;
        private TaskStatus _status;

        #endregion Fields

        #region Constructors (6)

        /// <summary>
        /// Initializes a new instance of the <see cref="Task" /> class.
        /// </summary>
        /// <param name="action">The action to be executed asynchronously.</param>
        public Task(Action action)
            : this(action, null, TaskCreationOptions.None)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Task" /> class.
        /// </summary>
        /// <param name="action">The action to be executed asynchronously.</param>
        /// <param name="token">The token used to cancel the <see cref="Task" />.</param>
        public Task(Action action, CancellationToken token)
            : this(action, token, TaskCreationOptions.None)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Task" /> class.
        /// </summary>
        /// <param name="action">The action to be executed asynchronously.</param>
        /// <param name="creationOptions">One of the enumeration values that controls the behavior of the created <see cref="Task" />.</param>
        public Task(Action action, TaskCreationOptions creationOptions)
            : this(action, null, creationOptions)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Task" /> class.
        /// </summary>
        /// <param name="action">The action to be executed asynchronously.</param>
        /// <param name="token">The token used to cancel the <see cref="Task" />.</param>
        /// <param name="creationOptions">One of the enumeration values that controls the behavior of the created <see cref="Task" />.</param>
        public Task(Action action, CancellationToken token, TaskCreationOptions creationOptions)
        {
            // A new task stays Created and does nothing until a scheduler runs it. AsyncState is
            // always null.
            CreationOptions = creationOptions;
            _action = action;
            // CancellationToken is a reference type here. The null passed by the token-less
            // overloads means cancellation is never checked.
            _cancellationToken = token;
            AsyncState = null;
            CompletedSynchronously = false;
            Status = TaskStatus.Created;
        }

        #endregion Constructors

        #region Properties (7)

        /// <summary>
        /// Gets a value indicating whether the task was completed synchronously.
        /// </summary>
        public bool CompletedSynchronously { get; private set; }

        /// <summary>
        /// Gets the creation options of the <see cref="Task" />.
        /// </summary>
        /// <value>The creation options.</value>
        public TaskCreationOptions CreationOptions { get; private set; }

        /// <summary>
        /// Gets an exception that occurred while executing the <see cref="Task" />.
        /// </summary>
        public Exception Exception { get; internal set; }

        /// <summary>
        /// Gets a value indicating whether the <see cref="Task" />
        /// has been started and has finished. This is true in all states
        /// in which no execution will occur on the <see cref="Task" />.
        /// </summary>
        public bool IsCompleted
        {
            // Read under _handleLock because CompleteTask writes it under that lock.
            get
            {
                bool isCompleted;
                lock (_handleLock)
                {
                    isCompleted = _isCompleted;
                }
                return isCompleted;
            }
        }

        /// <summary>
        /// Gets the async state.
        /// </summary>
        /// <value>The async state.</value>
        public object AsyncState { get; private set; }

        /// <summary>
        /// Gets a <see cref="WaitHandle" /> that is used to wait for an asynchronous operation to complete.
        /// </summary>
        public WaitHandle AsyncWaitHandle
        {
            get
            {
                WaitHandle handle;
                lock (_handleLock)
                {
                    if (_disposed)
                    {
                        throw new ObjectDisposedException(GetType().FullName);
                    }

                    // The handle is created lazily and starts signalled if the task already
                    // completed. CompleteTask sets it under the same lock, so no completion can
                    // fall between creation and Set.
                    handle = _handle ?? (_handle = new ManualResetEvent(_isCompleted));
                }
                return handle;
            }
        }

        /// <summary>
        /// Gets the status of the <see cref="Task" />.
        /// </summary>
        public TaskStatus Status
        {
            get
            {
                TaskStatus status;
                lock (_statusLock)
                {
                    status = _status;
                }
                return status;
            }
            internal set
            {
                lock (_statusLock)
                {
                    _status = value;
                }
            }
        }

        #endregion Properties

        #region Methods (9)

        /// <summary>
        /// Factory method to create and start a new <see cref="Task"/>.
        /// </summary>
        public static readonly TaskFactory Factory = new TaskFactory(TaskScheduler.Current);

        #region Public Methods (4)

        /// <summary>
        /// Releases all resources used by this <see cref="Task"/>.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Starts the <see cref="Task" /> with the default <see cref="TaskScheduler" />.
        /// </summary>
        public void Start()
        {
            Start(TaskScheduler.Current);
        }

        /// <summary>
        /// Starts the <see cref="Task" /> with the speicified <see cref="TaskScheduler" />.
        /// </summary>
        /// <param name="scheduler">The scheduler used to execute the task.</param>
        public void Start(TaskScheduler scheduler)
        {
            // The scheduler chooses the thread. Start does not check Status; only Execute refuses
            // a task that is already Running.
            scheduler.ExecuteTask(this);
        }

        /// <summary>
        /// Waits for the <see cref="Task" /> to complete execution.
        /// </summary>
        public void Wait()
        {
            // -1 waits with no time limit.
            Wait(-1);
        }

        #endregion Public Methods

        #region Private Methods (5)

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing">
        /// <c>true</c> to release both managed and unmanaged resources; otherwise, <c>false</c>.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // _disposed is set under the lock first, so AsyncWaitHandle and Execute see it before
            // the handle closes. A waiter already blocked on the handle is caught by Wait.
            if (disposing)
            {
                lock (_handleLock)
                {
                    _disposed = true;
                }
                if (_handle != null)
                {
                    _handle.Close();
                }
            }
        }

        /// <summary>
        /// Signals any handle that already exists; a handle created afterwards starts signalled
        /// instead.
        /// </summary>
        internal void CompleteTask()
        {
            lock (_handleLock)
            {
                _isCompleted = true;

                if (_handle != null)
                {
                    _handle.Set();
                }
            }
        }

        /// <summary>
        /// Returns false if disposed, already Running, or cancelled while the action ran. Returns
        /// true if cancelled before starting (the action is skipped) or if the action finished.
        /// Exceptions from the action propagate and leave Status at Running.
        /// </summary>
        internal bool Execute()
        {
            // Holding _statusLock across the checks and the switch to Running makes check-and-set
            // atomic, so two concurrent calls cannot both run the action. The Status property
            // re-enters this lock, which Monitor allows.
            lock (_statusLock)
            {
                lock (_handleLock)
                {
                    if (_disposed)
                    {
                        return false;
                    }
                }

                if (Status == TaskStatus.Running)
                {
                    return false;
                }

                if (_cancellationToken != null &&
                    _cancellationToken.IsCancellationRequested)
                {
                    Status = TaskStatus.Canceled;
                    return true;
                }

                Status = TaskStatus.Running;
            }


            // The action runs outside both locks, so Status and IsCompleted stay readable while it
            // works.
            _action();

            lock (_statusLock)
            {
                // A cancellation requested while the action ran marks the task Canceled, even
                // though the action finished.
                if (_cancellationToken != null &&
                    _cancellationToken.IsCancellationRequested)
                {
                    Status = TaskStatus.Canceled;
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Waits for the length of time for the <see cref="Task" /> to complete.
        /// </summary>
        /// <param name="timeout">The duration to wait before returning if the <see cref="Task" /> does not complete.</param>
        /// <returns><c>true</c> if the operation completed before the timeout, otherwise <c>false</c>.</returns>
        public bool Wait(int timeout)
        {
            // If the task is already disposed this throws ObjectDisposedException, outside the try
            // below.
            var handle = AsyncWaitHandle;
            try
            {
                return handle.WaitOne(timeout, false);
            }
            catch (ObjectDisposedException)
            {
                // handle has been disposed because the thread completed before
                // we tried to wait for it, so ignore exception.
                return true;
            }
        }

        #endregion Private Methods

        #endregion Methods
    }
}
