/*
 * Runs one background import or export job from a lightbox and shows its progress, log and
 * completion through bindable properties. OnLightboxLoad clears state and restores the remembered
 * folder. BeginWorkCommand checks CanBeginWork, then BeginWork runs the subclass preview and
 * overwrite prompt, and RunWorkerAsync gets a worker from the subclass, wires its events and
 * starts it. OnWorkComplete unhooks those events, switches the button label to Close and stores
 * the folder. Cancel shares the WaitingForCancel flag and CancelEvent with a helper
 * BackgroundWorker that waits up to five seconds for the job to finish.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.BackgroundIo;
using SELVEREN.Common.Logging;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public abstract class BackgroundIoLightboxViewModel : ViewModelBase, ILightbox
    {
        private const string TimeFormat = "hh:mm:ss.ff";

        private readonly IoType _ioType;
        private string _folderPath;
        private ICommand _browseClickCmd;
        private bool _moreOptionsVisible;
        private ICommand _cancelCommand;
        private string _exportLog;
        private bool _showProgressBar;
        private int _progressValue;
        private bool _overwrite;
        private string _filename;
        private string _cancelCloseLabel;
        private ICommand _exportCommand;
        private IBackgroundIo _backgroundWorker;
        /// <summary>
        /// True from a Cancel request until the job completes or the wait times out; while true,
        /// CanCancel disables the cancel command and OnWaitCancelComplete treats the wait as
        /// failed.
        /// </summary>
        protected bool WaitingForCancel;
        protected readonly AutoResetEvent CancelEvent = new AutoResetEvent(false);

        public event EventHandler<LightboxHideEventArgs> HideRequested;

        protected BackgroundIoLightboxViewModel(IoType ioType)
        {
            _ioType = ioType;
        }

        protected abstract IBackgroundIo GetBackgroundWorker();

        public string FolderPath
        {
            get { return _folderPath; }
            // Only a real change can be vetoed by PreviewFolderPathChange; assigning the current
            // value again still raises PropertyChanged but skips OnFolderPathChanged.
            set
            {
                bool changed = false;
                if (value != _folderPath)
                {
                    changed = true;
                    if (!PreviewFolderPathChange(value))
                        return;
                }
                _folderPath = value;
                RaisePropertyChanged("FolderPath");
                if (changed)
                    OnFolderPathChanged();
            }
        }

        protected virtual void OnFolderPathChanged()
        {
        }

        protected virtual bool PreviewFolderPathChange(string newValue)
        {
            return true;
        }

        public bool MoreOptionsVisible
        {
            get { return _moreOptionsVisible; }
            set
            {
                _moreOptionsVisible = value;
                RaisePropertyChanged("MoreOptionsVisible");
            }
        }

        public string ExportLog
        {
            get { return _exportLog; }
            set
            {
                _exportLog = value;
                RaisePropertyChanged("ExportLog");
            }
        }

        public bool ShowProgressBar
        {
            get { return _showProgressBar; }
            set
            {
                _showProgressBar = value;
                RaisePropertyChanged("ShowProgressBar");
            }
        }

        public int ProgressValue
        {
            get { return _progressValue; }
            set
            {
                _progressValue = value;
                RaisePropertyChanged("ProgressValue");
            }
        }

        public bool Overwrite
        {
            get { return _overwrite; }
            set
            {
                _overwrite = value;
                RaisePropertyChanged("Overwrite");
            }
        }

        public string FileName
        {
            get { return _filename; }
            set
            {
                _filename = value;
                RaisePropertyChanged("FileName");
            }
        }

        public string CancelCloseLabel
        {
            // After a job finishes this becomes Close, and the same CancelCommand then just hides
            // the lightbox because no worker is busy.
            get { return _cancelCloseLabel ?? (_cancelCloseLabel = "Cancel"); }
            set
            {
                _cancelCloseLabel = value;
                RaisePropertyChanged("CancelCloseLabel");
            }
        }

        public ICommand BrowseClickCmd
        {
            get { return _browseClickCmd ?? (_browseClickCmd = new RelayCommand(OnBrowseClick)); }
        }

        public ICommand CancelCommand
        {
            get { return _cancelCommand ?? (_cancelCommand = new RelayCommand(Cancel, CanCancel)); }
        }

        public ICommand BeginWorkCommand
        {
            get { return _exportCommand ?? (_exportCommand = new RelayCommand<object>(BeginWork, CanBeginWork)); }
        }

        /// <summary>
        /// A null FileName passes here and BeginWork later turns it into an empty string. A name
        /// such as "a?b.csv" is rejected because '?' is an invalid file-name character. Subclasses
        /// add conditions through OnCanBeginWork.
        /// </summary>
        protected virtual bool CanBeginWork(object o)
        {
            if (string.IsNullOrWhiteSpace(FolderPath))
                return false;
            if (Path.GetInvalidPathChars().Any(ch => FolderPath.Contains(ch.ToString(CultureInfo.InvariantCulture))))
                return false;
            if (FileName != null && Path.GetInvalidFileNameChars().Any(ch => FileName.Contains(ch.ToString(CultureInfo.InvariantCulture))))
                return false;
            if (_backgroundWorker != null && _backgroundWorker.IsBusy)
                return false;
            return OnCanBeginWork();
        }

        protected virtual bool OnCanBeginWork()
        {
            return true;
        }

        private void BeginWork(object commandParameter)
        {
            if (BeginWork())
                RunWorkerAsync();
        }

        protected virtual bool BeginWork()
        {
            if (FileName == null)
                FileName = string.Empty;

            var args = new PreviewBeginWorkArgs(_ioType);
            // Subclasses can stop the run or switch off the overwrite prompt through args before
            // any file check.
            OnPreviewBeginWork(args);
            if (args.CancelWorkerExecution)
                return false;

            // The prompt sets Overwrite from the user's answer; when nothing exists at the target,
            // Overwrite keeps its earlier value and is handed to the worker unchanged.
            if (args.PromptOverrideMessage)
            {
                string path = Path.Combine(FolderPath, FileName);
                if (File.Exists(path) || Directory.Exists(path))
                {
                    var result = MessageBox.Show("The file already exists.  Do you want to overwrite " + FileName + "?", "Overwrite Existing?", MessageBoxButton.YesNo, MessageBoxImage.Exclamation);
                    Overwrite = result == MessageBoxResult.Yes;
                    if (!Overwrite)
                    {
                        ExportLog = "Quitting because file already exists";
                        return false;
                    }
                }
                else
                {
                    string nameWithoutExtension = Path.GetFileNameWithoutExtension(FileName);
                    if (nameWithoutExtension != null)
                    {
                        // When the exact target is absent, a folder named after the file without
                        // its extension is checked too, so FileName "catalog.csv" checks
                        // FolderPath\catalog.
                        path = Path.Combine(FolderPath, nameWithoutExtension);
                        if (Directory.Exists(path))
                        {
                            var result = MessageBox.Show("The directory already exists.  Do you want to overwrite " + nameWithoutExtension + "?", "Overwrite Existing?", MessageBoxButton.YesNo, MessageBoxImage.Exclamation);
                            Overwrite = result == MessageBoxResult.Yes;
                            if (!Overwrite)
                            {
                                ExportLog = "Quitting because file already exists";
                                return false;
                            }
                        }
                    }
                }
            }
            return true;
        }

        protected void RunWorkerAsync()
        {
            // Progress, log and cancel state are cleared before the new worker is created, so
            // output from an earlier run does not mix into this one.
            ProgressValue = 0;
            ShowProgressBar = true;
            ExportLog = string.Empty;
            WaitingForCancel = false;
            // Every run gets a new worker from the subclass, and its Overwrite is set from the
            // prompt result even if the subclass already set it.
            _backgroundWorker = GetBackgroundWorker();
            _backgroundWorker.Overwrite = Overwrite;
            _backgroundWorker.ErrorOccured += OnErrorOccured;
            _backgroundWorker.ProgressChanged += OnProgressChanged;
            _backgroundWorker.StatusMessageReceived += OnStatusMessageReceived;
            _backgroundWorker.WorkCompleted += OnWorkComplete;
            _backgroundWorker.RunWorkerAsync();
        }

        protected virtual void OnPreviewBeginWork(PreviewBeginWorkArgs args)
        {
        }

        private void OnWorkComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // Detaching here does not stop OnCancelCompleted from running for the same completion,
            // because it is already in the invocation list; it runs after this handler since it
            // was added later.
            _backgroundWorker.ErrorOccured -= OnErrorOccured;
            _backgroundWorker.ProgressChanged -= OnProgressChanged;
            _backgroundWorker.StatusMessageReceived -= OnStatusMessageReceived;
            _backgroundWorker.WorkCompleted -= OnWorkComplete;
            // Clearing the flag before OnWaitCancelComplete runs is what tells that handler the
            // cancellation finished in time.
            WaitingForCancel = false;
            // Makes WPF re-query CanExecute so the begin and cancel commands update now that the
            // worker is idle.
            CommandManager.InvalidateRequerySuggested();
            CancelCloseLabel = "Close";
            OnWorkComplete(e);
        }

        protected virtual void OnWorkComplete(RunWorkerCompletedEventArgs e)
        {
            // Export and Write open the folder in the shell only after a successful, uncancelled
            // run, and a failure to open is appended to the log. The folder is stored as the last
            // export directory either way, while Import and Read store it as the last import
            // directory.
            if (_ioType == IoType.Export || _ioType == IoType.Write)
            {
                if (!e.Cancelled && e.Error == null)
                {
                    try
                    {
                        System.Diagnostics.Process.Start(FolderPath);
                    }
                    catch (Exception ex)
                    {
                        ExportLog = ExportLog + Environment.NewLine + ex.Message;
                    }
                }
                Properties.Settings.Default.LastExportDirectory = FolderPath;
                Properties.Settings.Default.Save();
                return;
            }
            Properties.Settings.Default.LastImportDirectory = FolderPath;
            Properties.Settings.Default.Save();
        }

        private void OnStatusMessageReceived(object sender, BackgroundIoStatusArgs e)
        {
            AppendLogLine(e.Message);
        }

        private void OnErrorOccured(object sender, BackgroundIoErrorArgs e)
        {
            AppendLogLine(e.Message);
            // The stack trace, when present, goes only to the debug log, not to the visible log.
            ErrorLogger.Debug(e.Message + (e.StackTrace == null ? string.Empty : Environment.NewLine + e.StackTrace));
        }

        private void AppendLogLine(string message)
        {
            // TimeFormat uses a 12-hour clock, so a message at 15:07:09.25 appears as
            // "03:07:09.25: message"; the first line gets no leading newline.
            string line = DateTime.Now.ToString(TimeFormat) + ": " + message;
            if (string.IsNullOrWhiteSpace(ExportLog))
                ExportLog = line;
            else
                ExportLog = ExportLog + Environment.NewLine + line;
        }

        private bool CanCancel()
        {
            return !WaitingForCancel;
        }

        private void Cancel()
        {
            // With a busy worker, this starts the timed wait and asks the worker to stop;
            // otherwise, including a press after completion, it just hides the lightbox.
            if (_backgroundWorker != null && _backgroundWorker.IsBusy && !WaitingForCancel)
            {
                WaitingForCancel = true;
                _backgroundWorker.WorkCompleted += OnCancelCompleted;
                // The wait runs on its own BackgroundWorker so the five-second block on
                // CancelEvent does not freeze the UI thread.
                var waiter = new BackgroundWorker();
                waiter.DoWork += WaitForCancel;
                waiter.RunWorkerCompleted += OnWaitCancelComplete;
                waiter.RunWorkerAsync();
                _backgroundWorker.CancelAsync();
                return;
            }
            NotifyHide();
        }

        private void OnWaitCancelComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // A flag that is still set means the job did not complete within the wait, so the
            // lightbox is hidden and the user is told the cancel failed.
            if (WaitingForCancel)
            {
                NotifyHide();
                WaitingForCancel = false;
                MessageBox.Show("Failed to cancel.  Timeout waiting for cancel.", "Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        private void WaitForCancel(object sender, DoWorkEventArgs e)
        {
            // On timeout the completion handler is detached, so a late completion neither signals
            // the event nor hides the lightbox again.
            if (!CancelEvent.WaitOne(5000))
            {
                if (_backgroundWorker != null)
                    _backgroundWorker.WorkCompleted -= OnCancelCompleted;
                ErrorLogger.Error("Failed to cancel background operation");
            }
        }

        private void OnCancelCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            CancelEvent.Set();
            NotifyHide();
        }

        protected void NotifyHide()
        {
            var handler = HideRequested;
            if (handler != null)
                handler(this, LightboxHideEventArgs.Empty);
        }

        private void OnProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            ProgressValue = e.ProgressPercentage;
        }

        protected virtual void OnBrowseClick()
        {
            var dialog = new System.Windows.Forms.FolderBrowserDialog { SelectedPath = FolderPath };
            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                FolderPath = dialog.SelectedPath;
        }

        protected void Reset()
        {
            OnLightboxLoad(null);
        }

        public void OnLightboxLoad(Dictionary<string, object> bundle)
        {
            ExportLog = string.Empty;
            Overwrite = false;
            // Read and Write keep whatever FolderPath already holds.
            if (_ioType == IoType.Export)
                FolderPath = Properties.Settings.Default.LastExportDirectory;
            else if (_ioType == IoType.Import)
                FolderPath = Properties.Settings.Default.LastImportDirectory;
            WaitingForCancel = false;
            // Clears any leftover signal so the next cancel wait cannot end at once.
            CancelEvent.Reset();
            CancelCloseLabel = "Cancel";
            ProgressValue = 0;
            ShowProgressBar = false;
            OnReset(bundle);
        }

        protected virtual void OnReset(Dictionary<string, object> bundle)
        {
        }

        /// <summary>
        /// The overwrite prompt is on by default for Export and Write only; OnPreviewBeginWork can
        /// change it or veto the run.
        /// </summary>
        protected class PreviewBeginWorkArgs
        {
            public bool CancelWorkerExecution { get; set; }
            public bool PromptOverrideMessage { get; set; }

            public PreviewBeginWorkArgs(IoType type)
            {
                if (type == IoType.Export || type == IoType.Write)
                    PromptOverrideMessage = true;
            }
        }

        protected enum IoType
        {
            Import = 0,
            Export = 1,
            Read = 2,
            Write = 3
        }
    }
}
