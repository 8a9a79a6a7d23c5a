/*
 * Runs a derived class's DoInBackground on a BackgroundWorker and passes its progress, status
 * messages, errors and completion to subscribers as events. RunWorkerAsync turns away a second
 * start while IsBusy is set. It then clears the error list, keeps the calling thread's dispatcher
 * only if that thread is STA, and starts a new worker. The DoWork handler calls DoInBackground and
 * turns any exception into a reported error. Status messages and errors are posted through the
 * kept dispatcher when there is one and raised directly otherwise, while progress goes through the
 * worker's own ReportProgress. Completion clears IsBusy and then raises WorkCompleted.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Threading;
using System.Windows.Threading;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.BackgroundIo
{
    public abstract class BackgroundIoBase: IBackgroundIo
    {
        /// <summary>
        /// Created anew for each run; it stays null until the first RunWorkerAsync, which
        /// ReportProgress depends on.
        /// </summary>
        private BackgroundWorker _worker;
        /// <summary>
        /// Set for each run; null means events are raised on whatever thread reports them.
        /// </summary>
        private Dispatcher _dispatcher;
        /// <summary>
        /// Default argument for the parameterless RunWorkerAsync; it reaches DoInBackground as
        /// BackgroundIoArgs.Argument.
        /// </summary>
        protected object Arg;
        private bool _isBusy;

		/// <summary>
		/// Runs on the worker thread; implementations can call ReportProgress, ReportStatus and
		/// ReportError and can poll CancelPending to stop early.
		/// </summary>
		protected abstract void DoInBackground(BackgroundIoArgs e);

        protected Dispatcher Dispatcher
        {
            get
            {
                return _dispatcher;
            }
        }

        /// <summary>
        /// Holds errors from the current run only, because it is cleared at each start.
        /// </summary>
        private readonly List<BackgroundIoErrorArgs> _errors = new List<BackgroundIoErrorArgs>();

        protected BackgroundIoBase(object arg)
        {
            Arg = arg;
        }
        protected BackgroundIoBase()
		{
		}

        #region IBackgroundIo Members

        public bool IsBusy
        {
            get { return _isBusy; }
        }

        /// <summary>
        /// RunWorkerAsync, its setup failure path and OnWorkComplete use this flag to prevent
        /// overlapping runs.
        /// </summary>
        protected void SetIsBusy(bool isBusy)
        {
            _isBusy = isBusy;
        }

        public event EventHandler<ProgressChangedEventArgs> ProgressChanged;

        public event EventHandler<BackgroundIoStatusArgs> StatusMessageReceived;

        public event EventHandler<RunWorkerCompletedEventArgs> WorkCompleted;

        public event EventHandler<BackgroundIoErrorArgs> ErrorOccured;

        /// <summary>
        /// Cancellation is cooperative: the worker itself is not cancelled, only the flag is set
        /// for DoInBackground to check. The status message is sent before the flag changes.
        /// </summary>
        public void CancelAsync()
        {
            ReportStatus("Cancelling...");

            CancelPending = true;
        }

        protected bool CancelPending
        {
            get;
            private set;
        }

        public string Filename { get; set; }

        public string DirectoryName { get; set; }

        public void RunWorkerAsync()
        {
            RunWorkerAsync(Arg);
        }

        public void RunWorkerAsync(object arg)
        {
            // A second start during an active run is reported as an error and ignored, and the
            // running job is left as it is.
            if (IsBusy)
            {
                ReportError(new BackgroundIoErrorArgs("Wait for the previous operation to complete", BackgroundIoErrorType.AttemptedActionWhileBusy));
                return;
            }

            // Reset before the new run, so a cancel requested during an earlier run does not stop
            // this one.
            CancelPending = false;

            try
            {
                SetIsBusy(true);
                _errors.Clear();

                //this accounts for thread affinity in WPF, and ensures that messages are delivered on the main UI thread
                _dispatcher = Dispatcher.CurrentDispatcher;

                if (_dispatcher != null)
                {
                    ApartmentState apartmentState = _dispatcher.Thread.GetApartmentState();
                    //we dont want to marshal back to the main thread if we are in an MTA (multi-threaded apartment) thread, because it causes AutoProject to hang
                    if (apartmentState != ApartmentState.STA)
                    {
                        _dispatcher = null;
                    }
                }

                // A new worker for each run, so handlers attached for earlier runs are not on it.
                _worker = new BackgroundWorker();
                _worker.DoWork += RunWorkerAsync;
                _worker.RunWorkerCompleted += OnWorkComplete;
                _worker.ProgressChanged += OnProgressChanged;
                _worker.WorkerReportsProgress = true;
                _worker.WorkerSupportsCancellation = true;

                // The argument arrives in DoWork as DoWorkEventArgs.Argument.
                _worker.RunWorkerAsync(arg);
            }
            catch (Exception e)
            {
                // A setup failure is recorded and raised synchronously on the calling thread.
                // IsBusy is cleared here because no started run will complete to clear it.
                var error = new BackgroundIoErrorArgs(e.Message, e, BackgroundIoErrorType.DataStorageException);
                _errors.Add(error);
                NotifyError(error);
                SetIsBusy(false);
            }
        }

        /// <summary>
        /// DoWork handler on the worker thread. Filename and DirectoryName are read at this moment.
        /// Exceptions from DoInBackground are caught and reported, so the completed event's Error
        /// does not carry them.
        /// </summary>
        private void RunWorkerAsync(object sender, DoWorkEventArgs e)
        {
            try
            {
                DoInBackground(new BackgroundIoArgs(e, Filename, DirectoryName));
            }
            catch (Exception ex)
            {
                ReportError(new BackgroundIoErrorArgs("Failed to complete: " + ex.Message, ex, BackgroundIoErrorType.DataStorageException));
            }
        }

        private void NotifyError(BackgroundIoErrorArgs args)
        {
            if (ErrorOccured != null)
            {
                ErrorOccured(this, args);
            }
        }

        /// <summary>
        /// Wraps the live list instead of copying it, so errors reported later also appear in a
        /// collection that was already returned.
        /// </summary>
        public ReadOnlyCollection<BackgroundIoErrorArgs> Errors
        {
            get
            {
                return new ReadOnlyCollection<BackgroundIoErrorArgs>(_errors);
            }
        }

        public bool Overwrite { get; set; }

        /// <summary>
        /// Errors are stored and logged only while ErrorOccured has a subscriber; with none, the
        /// call does nothing. Errors that carry an exception are logged as warnings before they are
        /// delivered.
        /// </summary>
        protected void ReportError(BackgroundIoErrorArgs error)
        {
            if (ErrorOccured != null)
            {
                _errors.Add(error);
                if (error.Exception != null)
                {
                    ErrorLogger.Warn(error.Message, error.Exception);
                }

                if (_dispatcher != null)
                {
                    // Posted asynchronously, so the event is raised on the dispatcher thread after
                    // this call returns.
                    _dispatcher.BeginInvoke(new Action(() => NotifyError(error)));
                }
                else
                {
                    NotifyError(error);
                }
            }
        }

        private void OnProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            NotifyProgressChanged(e);
        }

        private void NotifyProgressChanged(ProgressChangedEventArgs e)
        {
            if (ProgressChanged != null)
            {
                ProgressChanged(this, e);
            }
        }

        /// <summary>
        /// Before any run _worker is null and the event is raised directly. During a run,
        /// BackgroundWorker raises ProgressChanged through the synchronization context it captured
        /// when the run was started.
        /// </summary>
        protected void ReportProgress(int percentProgress)
        {
            if (_worker != null)
            {
                _worker.ReportProgress(percentProgress);
            }
            else
            {
                NotifyProgressChanged(new ProgressChangedEventArgs(percentProgress, null));
            }
        }

        /// <summary>
        /// IsBusy is cleared before WorkCompleted, so handlers can start the next run.
        /// </summary>
        private void OnWorkComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            SetIsBusy(false);
            if (WorkCompleted != null)
            {
                WorkCompleted(this, e);
            }
        }

        /// <summary>
        /// With no subscriber the message is dropped and nothing is queued.
        /// </summary>
        protected void ReportStatus(string message)
        {
            if (StatusMessageReceived != null)
            {
                //this should be async to account for thread affinity in WPF, and ensures that messages are delivered on the main UI thread
                if (_dispatcher != null)
                {
                    _dispatcher.BeginInvoke(new Action(() => NotifyProgressMessageReceived(message)));
                }
                else
                {
                    NotifyProgressMessageReceived(message);
                }
            }
        }

        private void NotifyProgressMessageReceived(string message)
        {
            // Checked again because handlers can be removed between posting the message and its
            // delivery.
            if (StatusMessageReceived != null)
            {
                StatusMessageReceived(this, new BackgroundIoStatusArgs(message));
            }
        }
        #endregion
    }
}
