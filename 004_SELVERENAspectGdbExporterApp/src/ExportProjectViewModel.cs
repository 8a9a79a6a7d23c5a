/*
 * Drives an export dialog that writes the current project either as shapefiles or into a file
 * geodatabase folder, using a background ProjectExporter. The constructor loads saved part-type
 * and coverage lists and passes them to Reset. Reset fills the folder, file name and layer filters
 * from the project and the settings, and writes to the exporter, so SetExportFileType must have
 * created one before it runs. ExportProject hooks the progress, status, error and completion
 * events and starts the worker; OnExportComplete unhooks them, marks the dialog finished and saves
 * the folder. Cancel either closes the dialog through HideRequested or asks the exporter to stop,
 * then waits up to five seconds on a background worker for it to finish.
 */
using System;
using System.Collections;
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
using SELVEREN.Aspect.GdbExporterApp.Properties;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Projects.Csv;
using SELVEREN.Common.Logging;
using System.Windows.Forms;
using MessageBox = System.Windows.MessageBox;
using Path = System.IO.Path;

namespace SELVEREN.Aspect.GdbExporterApp
{
    public class ExportProjectViewModel : ViewModelBase
    {
        /// <summary>
        /// Keys for the bundle that Reset reads. The export-type entry is optional and is used only
        /// when it holds a boxed ExportFileType.
        /// </summary>
        public const string EXPORT_TYPE_KEY = "ExportType";
        public const string VISIBLE_COVERAGES_KEY = "VisibleCoverages";
        public const string VISIBLE_PART_TYPES_KEY = "VisiblePartTypes";
        /// <summary>
        /// OnCancelCompleted signals it and WaitForCancel waits on it. Because it auto-resets, each
        /// signal releases exactly one wait.
        /// </summary>
        private readonly AutoResetEvent _cancelEvent = new AutoResetEvent(false);
        private ICommand _exportCommand;
        private string _folderPath;
        private bool _overwrite;
        private int _progressValue;
        private bool _showProgressBar;
        private string _exportLog;
        private ICommand _cancelCommand;
        /// <summary>
        /// True from a cancel request until the export completes or the five-second wait expires.
        /// While it is set, CancelCommand is disabled and Cancel does nothing further.
        /// </summary>
        private bool _waitingForCancel;

        private ICommand _browseClickCmd;
        private string _cancelCloseLabel;
        private string _exportFileName;
        private IProjectStorage _projectStorage;
        private bool _moreOptionsVisible;
        private bool _exportVisibleLayersChecked;
        private string _visibleLayersToolTip;
        private bool _exportAllLayersChecked;
        private string _fileTypeName;
        private ExportFileType _currentExportMode;
        
        public ExportProjectViewModel()
        {
            // The exporter must exist before Reset, which assigns its filter lists. At this point
            // the file name and folder are still null, so the exporter starts without them.
            SetExportFileType(ExportFileType.Gdb);

            var bundle = new Dictionary<string, object>();
            var partTypes = new List<string>();
            var coverages = new List<string>();
            // Fills each list from the file GdbExporter names. They become the visible-layer
            // filters and the tooltip text in Reset.
            ListSerializer.Deserialize(partTypes, GdbExporter.GetVisiblePartTypesPath());
            ListSerializer.Deserialize(coverages, GdbExporter.GetVisibleCoveragespath());
            bundle.Add(VISIBLE_PART_TYPES_KEY, partTypes);
            bundle.Add(VISIBLE_COVERAGES_KEY, coverages);

            Reset(bundle);
        }

        public event EventHandler HideRequested;

        public ICommand ExportCommand
        {
            get
            {
                // Created once on first access. WPF re-queries CanExportProject, so the button
                // follows folder, name, busy and completion state.
                return _exportCommand ?? (_exportCommand = new RelayCommand(ExportProject, CanExportProject));
            }
        }

        /// <summary>
        /// Builds a new exporter on each call, so handlers and filter lists on the old instance do
        /// not carry over. The CurrentExportMode setter copies the two lists across itself.
        /// </summary>
        public void SetExportFileType(ExportFileType exportFileType)
        {
            _currentExportMode = exportFileType;

            switch (exportFileType)
            {
                case ExportFileType.Shape:
                    Exporter = new ShapeFileExporter(App.ProjectStorage)
                                   {
                                       Filename = ExportFileName,
                                       DirectoryName = FolderPath
                                   };
                    FileTypeName = "Shape";
                    break;
                case ExportFileType.Gdb:
                    Exporter = new GdbExporter(App.ProjectStorage)
                                   {                                     
                                       Filename = ExportFileName,
                                       DirectoryName = FolderPath
                                   };

                    FileTypeName = "GDB";
                    break;
                default:
                    throw new ArgumentOutOfRangeException("exportFileType");
            }
        }

        public ExportFileType CurrentExportMode
        {
            get
            {
                return _currentExportMode;
            }
            set
            {
                // The lists are read before SetExportFileType replaces the exporter; otherwise the
                // layer filters Reset chose would be lost when the user switches mode.
                var partTypes = Exporter.ExportPartTypeList;
                var coverages = Exporter.ExportCoverageList;
                SetExportFileType(value);
                Exporter.ExportPartTypeList = partTypes;
                Exporter.ExportCoverageList = coverages;
                RaisePropertyChanged("CurrentExportMode");
            }
        }

        public string FolderPath
        {
            get
            {
                return _folderPath;
            }
            set
            {
                _folderPath = value;
                RaisePropertyChanged("FolderPath");
            }
        }

        public bool Overwrite
        {
            get
            {
                return _overwrite;
            }
            set
            {
                _overwrite = value;
                RaisePropertyChanged("Overwrite");
            }
        }

        public int ProgressValue
        {
            get
            {
                return _progressValue;
            }
            set
            {
                _progressValue = value;
                RaisePropertyChanged("ProgressValue");
            }
        }

        public bool ShowProgressBar
        {
            get
            {
                return _showProgressBar;
            }
            private set
            {
                _showProgressBar = value;
                RaisePropertyChanged("ShowProgressBar");
            }
        }

        public string ExportLog
        {
            get
            {
                return _exportLog;
            }
            set
            {
                _exportLog = value;
                RaisePropertyChanged("ExportLog");
            }
        }

        /// <summary>
        /// The same command serves as Cancel during a run and as Close otherwise, matching
        /// CancelCloseLabel.
        /// </summary>
        public ICommand CancelCommand
        {
            get
            {
                return _cancelCommand ?? (_cancelCommand = new RelayCommand(Cancel, CanCancel));
            }
        }

        public ICommand BrowseClickCmd
        {
            get
            {
                return _browseClickCmd ?? (_browseClickCmd = new RelayCommand(OnBrowseClick, CanBrowseClick));
            }
        }

        public string CancelCloseLabel
        {
            get
            {
                return _cancelCloseLabel;
            }
            set
            {
                _cancelCloseLabel = value;
                RaisePropertyChanged("CancelCloseLabel");
            }
        }

        public string ExportFileName
        {
            get
            {
                return _exportFileName;
            }
            set
            {
                _exportFileName = value;
                RaisePropertyChanged("ExportFileName");
            }
        }

        public bool MoreOptionsVisible
        {
            get
            {
                return _moreOptionsVisible;
            }
            set
            {
                _moreOptionsVisible = value;
                RaisePropertyChanged("MoreOptionsVisible");
            }
        }

        public bool ExportVisibleLayersChecked
        {
            get
            {
                return _exportVisibleLayersChecked;
            }
            set
            {
                _exportVisibleLayersChecked = value;
                RaisePropertyChanged("ExportVisibleLayersChecked");
            }
        }

        public string VisibleLayersToolTip
        {
            get
            {
                return _visibleLayersToolTip;
            }
            set
            {
                _visibleLayersToolTip = value;
                RaisePropertyChanged("VisibleLayersToolTip");
            }
        }

        public bool ExportAllLayersChecked
        {
            get
            {
                return _exportAllLayersChecked;
            }
            set
            {
                _exportAllLayersChecked = value;
                RaisePropertyChanged("ExportAllLayersChecked");
            }
        }

        public string FileTypeName
        {
            get
            {
                return _fileTypeName;
            }
            set
            {
                _fileTypeName = value;
                RaisePropertyChanged("FileTypeName");
            }
        }

        /// <summary>
        /// Browsing is blocked only while an export runs; a null exporter still allows it.
        /// </summary>
        private bool CanBrowseClick()
        {
            if (Exporter != null && Exporter.IsBusy)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// SetExportFileType replaces this instance. ExportProject, Cancel and Reset all act on
        /// whichever instance is current at the time of the call.
        /// </summary>
        protected ProjectExporter Exporter { get; private set; }

        private void OnBrowseClick()
        {
            // A WinForms folder dialog opens at the current folder. Only an OK result changes
            // FolderPath.
            var folderBrowseBackend = new FolderBrowserDialog { SelectedPath = FolderPath };
            if (folderBrowseBackend.ShowDialog() == DialogResult.OK)
            {
                FolderPath = folderBrowseBackend.SelectedPath;
                
            }
        }

        private bool CanCancel()
        {
            return !_waitingForCancel;
        }

        /// <summary>
        /// When no export is running, this only raises HideRequested, which ViewModelLocator turns
        /// into application shutdown. During a run it attaches OnCancelCompleted and starts the
        /// watchdog before calling CancelAsync, so even a quick stop still signals the wait.
        /// </summary>
        private void Cancel()
        {
            if (Exporter.IsBusy && !_waitingForCancel)
            {
                _waitingForCancel = true;

                Exporter.WorkCompleted += OnCancelCompleted;
                var waitingThread = new BackgroundWorker();
                waitingThread.DoWork += WaitForCancel;
                waitingThread.RunWorkerCompleted += OnWaitCancelComplete;
                waitingThread.RunWorkerAsync();

                Exporter.CancelAsync();
            }
            else
            {
                NotifyHide();
            }
        }

        /// <summary>
        /// Runs after WaitForCancel returns. If the export finished, OnExportComplete has already
        /// cleared _waitingForCancel and nothing happens here. If the flag is still set, the wait
        /// timed out, so the dialog hides and a warning is shown.
        /// </summary>
        private void OnWaitCancelComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            if (_waitingForCancel)
            {
                NotifyHide();
                _waitingForCancel = false;
                MessageBox.Show("Failed to cancel export.  Timeout waiting for cancel.", "Error",
                                MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Waits on a worker thread for up to 5000 ms. On timeout it removes the completion hook,
        /// so a late finish does not raise HideRequested a second time.
        /// </summary>
        private void WaitForCancel(object sender, DoWorkEventArgs e)
        {
            if (!_cancelEvent.WaitOne(5000))
            {
                if (Exporter != null) Exporter.WorkCompleted -= OnCancelCompleted;
            }
        }

        /// <summary>
        /// Wakes WaitForCancel and closes the dialog once a cancelled export reports that it has
        /// completed.
        /// </summary>
        private void OnCancelCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            _cancelEvent.Set();
            NotifyHide();
        }

        /// <summary>
        /// Both text fields must be non-blank and free of invalid path characters. Example: the
        /// name "site/a" fails the file-name check because '/' is not allowed in a file name.
        /// </summary>
        private bool CanExportProject()
        {
            if (string.IsNullOrWhiteSpace(FolderPath))
            {
                return false;
            }
            if (string.IsNullOrWhiteSpace(ExportFileName))
            {
                return false;
            }

            if (Path.GetInvalidPathChars().Any(ch => FolderPath.Contains(ch.ToString(CultureInfo.InvariantCulture))
                || ExportFileName.Contains(ch.ToString(CultureInfo.InvariantCulture))))
            {
                return false;
            }

            if (Path.GetInvalidFileNameChars().Any(ch => ExportFileName.Contains(ch.ToString(CultureInfo.InvariantCulture))))
            {
                return false;
            }

            // A running export disables the button. ExportComplete then keeps it disabled after a
            // run until Reset clears the flag.
            if (Exporter.IsBusy)
            {
                return false;
            }
            if (ExportComplete)
            {
                return false;
            }

         
            return true;
        }

        private void ExportProject()
        {
            ShowProgressBar = true;
            ProgressValue = 0;

            // Example: the name "Site" in Gdb mode under the folder D:\Out gives "Site.gdb" and
            // D:\Out\Site.gdb. An extension already on the name is replaced, not added to.
            var filename = Path.ChangeExtension(ExportFileName, GetExtension(CurrentExportMode));
            var fullOutputPath = Path.Combine(FolderPath, filename);
            if (Path.GetInvalidPathChars().Any(ch => fullOutputPath.Contains(ch.ToString(CultureInfo.InvariantCulture))))
            {
                MessageBox.Show("Invalid characters in output path: " + fullOutputPath, "Export Failed", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            // The output is checked as a directory because a file geodatabase is a folder. Without
            // Overwrite, the user is asked; declining shows more options and starts nothing.
            if (Directory.Exists(fullOutputPath))
            {
                if (!Overwrite)
                {
                    if (MessageBox.Show(string.Format("The folder {0} already exists.  Would you like to overwrite this data?", ExportFileName)
                        , "Warning", MessageBoxButton.YesNo, MessageBoxImage.Warning) == MessageBoxResult.Yes)
                    {
                        Overwrite = true;
                    }
                    else
                    {
                        MoreOptionsVisible = true;
                        return;
                    }
                }
            }

            // These values are pushed just before the start because the user may have edited them
            // after SetExportFileType copied them into the exporter.
            Exporter.Filename = filename;
            Exporter.DirectoryName = FolderPath;
            Exporter.Overwrite = Overwrite;
            // Handlers are attached for each run and detached in OnExportComplete, so repeated
            // runs do not stack duplicate handlers.
            Exporter.ProgressChanged += OnExportProgressChanged;
            Exporter.WorkCompleted += OnExportComplete;
            Exporter.ErrorOccured += OnExportError;
            Exporter.StatusMessageReceived += OnStatusMessageReceived;

            // Choosing all layers sets the part-type list to null; the coverage list stays as
            // Reset set it.
            if (ExportAllLayersChecked)
            {
                Exporter.ExportPartTypeList = null;
            }
            Exporter.RunWorkerAsync();
        }

        /// <summary>
        /// Appends one timestamped line to the log. Example: "Done" received at 14:05:09.123 is
        /// logged as "02:05:09.12: Done", because hh is the 12-hour clock with no AM/PM marker.
        /// </summary>
        private void OnStatusMessageReceived(object sender, Aspect.BackgroundIo.BackgroundIoStatusArgs e)
        {
            if (string.IsNullOrWhiteSpace(ExportLog))
            {
                ExportLog = string.Format("{0}: {1}",DateTime.Now.ToString("hh:mm:ss.ff"), e.Message);
            }
            else
            {
                ExportLog += Environment.NewLine + DateTime.Now.ToString("hh:mm:ss.ff") + ": " + e.Message;
            }
        }

        /// <summary>
        /// Uses the same log format as status messages. The message, plus the stack trace when one
        /// exists, also goes to the debug logger.
        /// </summary>
        private void OnExportError(object sender, SELVEREN.Aspect.BackgroundIo.BackgroundIoErrorArgs e)
        {
            if (string.IsNullOrWhiteSpace(ExportLog))
            {
                ExportLog = DateTime.Now.ToString("hh:mm:ss.ff") + ": " + e.Message;
            }
            else
            {
                ExportLog += Environment.NewLine + DateTime.Now.ToString("hh:mm:ss.ff") + ": " + e.Message;
            }
            ErrorLogger.Debug(e.Message + (e.StackTrace == null ? string.Empty : Environment.NewLine + e.StackTrace));
        }

        /// <summary>
        /// Runs after every run, including cancelled and failed ones. InvalidateRequerySuggested
        /// makes WPF re-check CanExecute, so Export stays disabled and Cancel is enabled again.
        /// </summary>
        private void OnExportComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            ExportComplete = true;
            Exporter.ProgressChanged -= OnExportProgressChanged;
            Exporter.WorkCompleted -= OnExportComplete;
            Exporter.ErrorOccured -= OnExportError;
            Exporter.StatusMessageReceived -= OnStatusMessageReceived;
            _waitingForCancel = false;
            CommandManager.InvalidateRequerySuggested();

            // The folder opens in the shell only after a successful run. If opening it fails, the
            // error is added to the log instead of being thrown.
            if (!(e.Cancelled || e.Error != null))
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
            // The button turns into Close, and the folder is saved as the last export directory
            // even after a cancelled or failed run.
            CancelCloseLabel = "Close";
            Settings.Default.LastExportDirectory = FolderPath;
            Settings.Default.Save();
        }

        /// <summary>
        /// OnExportComplete sets it and only Reset clears it; CanExportProject relies on it.
        /// </summary>
        protected bool ExportComplete { get; set; }

        private void NotifyHide()
        {
            // The handler is copied to a local first, so one removed between the null check and
            // the call cannot cause a null invocation.
            var handler = HideRequested;
            if (handler != null) handler(this, EventArgs.Empty);
        }

        private void OnExportProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            ProgressValue = e.ProgressPercentage;
        }

        /// <summary>
        /// If there is no project storage, it returns before changing any state. Otherwise it
        /// clears the run state and then applies the bundle; a null bundle only sets the part-type
        /// list to null.
        /// </summary>
        public void Reset(Dictionary<string, object> bundle)
        {
            _projectStorage = App.ProjectStorage;

            if (_projectStorage == null)
            {
                return;
            }

            _waitingForCancel = false;
            ExportComplete = false;
            // The backing field is written directly, so no change notification is raised for the
            // cleared log.
            _exportLog = string.Empty;
            Overwrite = false;
            ProgressValue = 0;
            ShowProgressBar = false;
            CancelCloseLabel = "Cancel";
            // Starts from the last saved export directory. If there is none, the empty value keeps
            // Export disabled until the user browses.
            FolderPath = Properties.Settings.Default.LastExportDirectory ?? string.Empty;
            ExportFileName = _projectStorage.GetProjectInfo().Name;
            ExportVisibleLayersChecked = true;
            ExportAllLayersChecked = false;
            VisibleLayersToolTip = string.Empty;
            if (bundle == null)
            {
                Exporter.ExportPartTypeList = null;
                return;
            }

            object objExportFileType;
            // A missing entry, or one of the wrong type, keeps the current mode and exporter.
            bundle.TryGetValue(EXPORT_TYPE_KEY, out objExportFileType);
            if (objExportFileType is ExportFileType)
            {
                SetExportFileType((ExportFileType)objExportFileType);
            }

            // Make export name unique.
            int i = 1;
            // Example: for project "Site" with Site.gdb present, it tries "Site - 2", "Site - 3"
            // and so on. After "Site - 11" it stops even if that name exists, and ExportProject's
            // overwrite prompt handles the clash.
            while (Directory.Exists(Path.Combine(FolderPath, ExportFileName + GetExtension(CurrentExportMode))))
            {
                i++;
                this.ExportFileName = _projectStorage.GetProjectInfo().Name + " - " + i;

                if (i > 10)
                {
                    break;
                }
            }

            object objPartTypeList;
            bundle.TryGetValue(VISIBLE_PART_TYPES_KEY, out objPartTypeList);
            // Coverages are applied only when a part-type list is present. Without one, only the
            // part-type list is set to null and the coverage list is left as it was.
            if ((objPartTypeList != null) && objPartTypeList is IEnumerable<string>)
            {
                object objCoverageList;
                bundle.TryGetValue(VISIBLE_COVERAGES_KEY, out objCoverageList);
                if (objCoverageList is IEnumerable<string>)
                {
                    Exporter.ExportCoverageList = (IEnumerable<string>)objCoverageList;
                }
                else
                {
                    Exporter.ExportCoverageList = null;
                }

                Exporter.ExportPartTypeList = objPartTypeList as IEnumerable<string>;
                // The tooltip shows each part type on its own line and skips items that are not
                // strings.
                foreach (var o in (IEnumerable)objPartTypeList)
                {
                    string txt = o as string;
                    if (txt != null)
                    {
                        if (string.IsNullOrWhiteSpace(VisibleLayersToolTip))
                        {
                            VisibleLayersToolTip = txt;
                        }
                        else
                        {
                            VisibleLayersToolTip += Environment.NewLine + txt;
                        }
                    }
                }

                string coverageName;
                if (objCoverageList != null)
                {
                    foreach (var o in (IEnumerable)objCoverageList)
                    {

                        // Example: "Wetland" is shown as "Wetland Coverage", while "Land coverage"
                        // stays as it is because the check ignores case.
                        coverageName = o.ToString();
                        
                        // Add "coverage" to the text.
                        if (!coverageName.ToLower().Contains("coverage"))
                        {
                            coverageName += " Coverage";
                        }

                        if (string.IsNullOrWhiteSpace(VisibleLayersToolTip))
                        {
                            VisibleLayersToolTip = coverageName;
                        }
                        else
                        {
                            VisibleLayersToolTip += Environment.NewLine + coverageName;
                        }
                    }
                }
            }
            else
            {
                Exporter.ExportPartTypeList = null;
            }
        }

        /// <summary>
        /// Shape returns no extension, so its output uses the bare name; Gdb returns ".gdb". Any
        /// other value also gets an empty string.
        /// </summary>
        private string GetExtension(ExportFileType currentExportMode)
        {
            switch (currentExportMode)
            {
                case ExportFileType.Shape:
                    return string.Empty;
                case ExportFileType.Gdb:
                    return ".gdb";
            }

            return string.Empty;
        }
    }
}
