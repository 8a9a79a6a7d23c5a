/*
 * Lets the user download map tiles for the current map extent into a per-project desktop cache,
 * then copy that cache to a connected mobile device. The commands put the long-running work
 * (DoCreateNew, DoSynchronize) on the thread pool. Those workers report back only through bound
 * properties such as ProgressState, ProgressPercent and the tile counts, and through the
 * CreationComplete and SynchronizationComplete events. ProgressState works as a small state
 * machine that the CanExecute methods read: Downloading allows cancelling, and Synchronized,
 * Canceled, CreationComplete or Error allow closing the progress window. A new cache is built in a
 * temporary folder first, and the existing desktop cache is backed up before it is replaced, so it
 * can be restored if copying fails.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Bing;
using ESRI.ArcGIS.Client.Geometry;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.ArcGIS.Basemap;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class BaseMapViewModel : ViewModelBase
    {
        #region Constants (1) 

        /// <summary>
        /// Largest width or height, in the map's own units, that CanDownloadBaseMap accepts for
        /// DownloadExtent; for example an extent 2500 wide and 3200 tall keeps the download command
        /// disabled.
        /// </summary>
        private const int MaxDownloadableExtentSpan = 3000;

        #endregion Constants 

        #region Fields (22) 

        /// <summary>
        /// Temporary folder with a random name chosen once per instance; BackupCache copies the old
        /// cache here before it is replaced, and DoCreateNew deletes it afterwards in every
        /// outcome.
        /// </summary>
        private readonly string _backupDirectory;
        private readonly string _confCdiPath;
        private readonly string _confXmlPath;
        /// <summary>
        /// Basemap folder of the project on the desktop; the three paths below are derived from it,
        /// CacheExists checks all four, and synchronization copies from here.
        /// </summary>
        private readonly string _desktopCacheDirectory;
        private readonly string _layersPath;
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        /// <summary>
        /// Matching basemap folder path on the device; CopyCacheToHandheld wipes and recreates it
        /// on every synchronization.
        /// </summary>
        private readonly string _mobileCacheDirectory;
        private readonly IMobileDevice _mobileDevice;
        private ICommand _cancelDownloadCommand;
        private ICommand _closeProgressWindowCommand;
        private ICommand _downloadBasemapCommand;
        private Envelope _downloadExtent;
        private TileCacheDownloadState _downloadState;
        private int _downloadedTiles;
        private string _headerText;
        private float _progressPercent;
        private bool _progressVisible;
        private int _remainingTiles;
        private ProgressState _state;
        private bool _syncInProgress;
        private ICommand _synchronizeCommand;
        /// <summary>
        /// Kept from the last download so CancelDownload can stop it while DownloadWithProxy is
        /// still running on a worker thread.
        /// </summary>
        private LocalTileCacheDownloader _tileCacheDownloader;

        #endregion Fields 

        #region Constructors (2) 

        /// <summary>
        /// Passes no map, so DownloadExtent is not updated automatically and must be set by the
        /// caller before CanDownloadBaseMap can return true.
        /// </summary>
        public BaseMapViewModel(Guid projectId, IMobileDevice mobileDevice, [Named("Volume")] LicenseProvider<AspectLicense> licenseProvider): this(projectId, mobileDevice, licenseProvider, null)
        {
        }

        /// <summary>
        /// Only the license provider is null-checked; mobileDevice is dereferenced later by
        /// CanSynchronize and the copy code. All cache paths are fixed here from the project id.
        /// When a map is given, its ExtentChanged event keeps DownloadExtent equal to the visible
        /// extent.
        /// </summary>
        public BaseMapViewModel(Guid projectId, IMobileDevice mobileDevice, [Named("Volume")] LicenseProvider<AspectLicense> licenseProvider, IEsriMap map)
        {
            if (licenseProvider == null)
            {
                throw new ArgumentNullException("licenseProvider");
            }

            _mobileDevice = mobileDevice;
            _licenseProvider = licenseProvider;
            ProjectId = projectId;

            var locator = new SynchableItemLocatorService<ProjectInfo>();
            string desktopProjectDirectory = locator.GetItemDirectoryPath(Locations.ActiveProjectDirectory, projectId);
            string mobileProjectDirectory = locator.GetItemDirectoryPath(Locations.MobileProjects, projectId);

            _desktopCacheDirectory = Path.Combine(desktopProjectDirectory, Locations.BasemapFolderName);
            _mobileCacheDirectory = Path.Combine(mobileProjectDirectory, Locations.BasemapFolderName);
            _backupDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

            _confXmlPath = Path.Combine(_desktopCacheDirectory, "conf.xml");
            _confCdiPath = Path.Combine(_desktopCacheDirectory, "conf.cdi");
            _layersPath = Path.Combine(_desktopCacheDirectory, "_alllayers");

            if (map!=null)
            {
                map.ExtentChanged += OnExtentChanged;
            }
            
        }

        #endregion Constructors 

        #region Properties (15) 

        /// <summary>
        /// Each command is created on first access and then reused, so the view always binds to the
        /// same instance.
        /// </summary>
        public ICommand CancelDownloadCommand
        {
            get
            {
                return _cancelDownloadCommand ?? (_cancelDownloadCommand = new RelayCommand(CancelDownload, CanCancelDownload));
            }
        }

        public ICommand CloseProgressWindowCommand
        {
            get
            {
                return _closeProgressWindowCommand ?? (_closeProgressWindowCommand = new RelayCommand(CloseProgressWindow, CanCloseProgressWindow));
            }
        }

        public ICommand DownloadBaseMapCommand
        {
            get
            {
                return _downloadBasemapCommand ?? (_downloadBasemapCommand = new RelayCommand(DownloadBaseMap, CanDownloadBaseMap));
            }
        }

        public Envelope DownloadExtent
        {
            get { return _downloadExtent; }
            set
            {
                _downloadExtent = value;
                RaisePropertyChanged(() => DownloadExtent);
            }
        }

        public TileCacheDownloadState DownloadState
        {
            get { return _downloadState; }
            set
            {
                // Equal values are skipped, so repeated progress events reporting the same stage
                // do not raise PropertyChanged each time.
                if (_downloadState == value)
                {
                    return;
                }
                _downloadState = value;
                RaisePropertyChanged("DownloadState");
            }
        }

        public int DownloadedTiles
        {
            get { return _downloadedTiles; }
            set
            {
                _downloadedTiles = value;
                RaisePropertyChanged("DownloadedTiles");
            }
        }

        public string HeaderText
        {
            get
            {
                return _headerText;
            }
            set
            {
                _headerText = value;
                RaisePropertyChanged("HeaderText");
            }
        }

        /// <summary>
        /// Must be set before downloading: CanDownloadBaseMap requires it and its active basemap
        /// layer, and DoCreateNew downloads from that layer.
        /// </summary>
        public MultiLayerManager LayerManager { get; set; }

        public float ProgressPercent
        {
            get { return _progressPercent; }
            set
            {
                _progressPercent = value;
                RaisePropertyChanged("ProgressPercent");
            }
        }

        public ProgressState ProgressState
        {
            get { return  _state; }
            set
            {
                _state = value;
                RaisePropertyChanged("ProgressState");
            }
        }

        public bool ProgressVisible
        {
            get { return _progressVisible; }
            set
            {
                _progressVisible = value;
                RaisePropertyChanged("ProgressVisible");
            }
        }

        public Guid ProjectId { get; private set; }

        public int RemainingTiles
        {
            get { return _remainingTiles; }
            set
            {
                _remainingTiles = value;
                RaisePropertyChanged("RemainingTiles");
            }
        }

        public ICommand SynchronizeBaseMapCommand
        {
            get { return _synchronizeCommand ?? (_synchronizeCommand = new RelayCommand(Synchronize, CanSynchronize)); }
        }

        /// <summary>
        /// Set only by DoSynchronize; true while the copy to the device runs and cleared in its
        /// finally block.
        /// </summary>
        public bool SyncInProgress
        {
            get { return _syncInProgress; }
            private set
            {
                _syncInProgress = value;
                RaisePropertyChanged("SyncInProgress");
            }
        }

        #endregion Properties 

        #region Events (2) 

        /// <summary>
        /// Raised after every creation attempt that had an extent, whether it succeeded, was
        /// canceled or failed; handlers run on the thread-pool thread.
        /// </summary>
        public event EventHandler<EventArgs> CreationComplete;
        /// <summary>
        /// Raised after every synchronization attempt whatever the outcome, on the worker thread;
        /// handlers must check ProgressState to tell success from failure.
        /// </summary>
        public event EventHandler<EventArgs> SynchronizationComplete;

        #endregion Events 

        #region Methods (19) 

        // Private Methods (19) 

        private void OnExtentChanged(object sender, ExtentEventArgs e)
        {
            // Runs on every pan or zoom, so the size check in CanDownloadBaseMap always sees the
            // newest extent.
            DownloadExtent = e.NewExtent;
        }
        /// <summary>
        /// Copies one local directory to the specified destination
        /// </summary>
        /// <param name="sourceDirectory">The source directory (and all subdirectories and files will be copied</param>
        /// <param name="destinationDirectory">The directory to copy the source directory.</param>
        private static void CopyLocalDirectoryToLocalDirectory(string sourceDirectory, string destinationDirectory)
        {
            // An existing destination is removed first so files absent from the source do not
            // survive; if that delete throws an IOException, it is only logged and copying
            // continues over whatever remains.
            try
            {
                if (Directory.Exists(destinationDirectory))
                {
                    Directory.Delete(destinationDirectory, true);
                }
            }
            catch (IOException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
            }
            Directory.CreateDirectory(destinationDirectory);

            // Folders are created before files so the target folder of every File.Copy exists;
            // each destination path is made by replacing the source path text with the destination
            // path.
            foreach (var dirPath in Directory.GetDirectories(sourceDirectory, "*", SearchOption.AllDirectories))
            {
                Directory.CreateDirectory(dirPath.Replace(sourceDirectory, destinationDirectory));
            }

            foreach (var newPath in Directory.GetFiles(sourceDirectory, "*.*", SearchOption.AllDirectories))
            {
                // Overwrite is true because a failed delete above can leave older files in place.
                File.Copy(newPath, newPath.Replace(sourceDirectory, destinationDirectory), true);
            }
        }

        private void BackupCache()
        {
            // Replaces any earlier backup made by this instance, since the backup path never
            // changes.
            CopyLocalDirectoryToLocalDirectory(_desktopCacheDirectory, _backupDirectory);
        }

        private bool CacheExists()
        {
            // The cache counts as present only when the folder, its _alllayers subfolder, conf.xml
            // and conf.cdi all exist; a partial cache is treated as absent, so it gives no
            // overwrite prompt and allows no synchronization.
            return Directory.Exists(_desktopCacheDirectory) && Directory.Exists(_layersPath) && File.Exists(_confXmlPath) && File.Exists(_confCdiPath);
        }

        private bool CanCancelDownload()
        {
            return ProgressState == ProgressState.Downloading;
        }

        private bool CanCloseProgressWindow()
        {
            // In the states the workers set while running (Downloading, Canceling, Copying,
            // Synchronizing), this returns false and the window stays open.
            return (ProgressState == ProgressState.Synchronized || ProgressState == ProgressState.Canceled || ProgressState == ProgressState.CreationComplete || ProgressState == ProgressState.Error);
        }

        private bool CanDownloadBaseMap()
        {
            LicenseProvision<AspectLicense> licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);
            // Returns false here only when the license is not valid and its level is neither Core
            // nor Volume; any other combination falls through to the map checks below.
            if (licenseProvision.LicenseState != LicenseState.Valid && licenseProvision.License.ProductLevel != AspectProductLevel.Core && licenseProvision.License.ProductLevel != AspectProductLevel.Volume)
            {
                return false;
            }
            // Also requires an extent no larger than MaxDownloadableExtentSpan on either side and
            // an active internet connection; the workers call InvalidateRequerySuggested when they
            // finish so this check is rerun.
            return LayerManager != null && LayerManager.ActiveBasemapLayer != null && DownloadExtent != null && DownloadExtent.Width <= MaxDownloadableExtentSpan && DownloadExtent.Height <= MaxDownloadableExtentSpan && ConnectionStatus.InternetConnectionActive;
        }

        private bool CanSynchronize()
        {
            // Needs both a connected device and a complete desktop cache.
            return _mobileDevice.DeviceAvailable && CacheExists();
        }

        private void CancelDownload()
        {
            // With no downloader yet, nothing happens. Otherwise the state becomes Canceling
            // before Stop, so that DoCreateNew turns the resulting false return into Canceled
            // rather than Error.
            if (_tileCacheDownloader != null)
            {
                ProgressState = ProgressState.Canceling;
                _tileCacheDownloader.Stop();
            }
        }

        private void CloseProgressWindow()
        {
            ProgressVisible = false;
        }

        /// <summary>
        /// Replaces the device cache with a copy of the desktop cache and reports progress as one
        /// combined count. On a device or IO exception it sets ProgressState to Error and returns
        /// false; other exceptions propagate.
        /// </summary>
        private bool CopyCacheToHandheld(string desktopCacheDirectory, string handheldCacheDirectory)
        {
            try
            {
                string[] dirsToCreate = Directory.GetDirectories(desktopCacheDirectory, "*", SearchOption.AllDirectories);
                string[] filesToCopy = Directory.GetFiles(desktopCacheDirectory, "*.*", SearchOption.AllDirectories);
                // For example, 4 folders and 20 files plus 6 old device files give 30 steps, so
                // each step adds about 3.3 percent.
                int totalOperations = dirsToCreate.Length + filesToCopy.Length;
                int completedOperations = 0;

                if (_mobileDevice.FileSystem.Directory.Exists(handheldCacheDirectory))
                {
                    // Old device files are deleted one at a time so each one counts toward
                    // progress; the recursive directory delete afterwards removes the emptied
                    // folders and is not counted.
                    string[] mobileCacheFiles = _mobileDevice.FileSystem.Directory.GetFiles(handheldCacheDirectory, "*", true);
                    totalOperations += mobileCacheFiles.Length;
                    foreach (string fileToDelete in mobileCacheFiles)
                    {
                        _mobileDevice.FileSystem.File.Delete(fileToDelete);
                        UpdateSyncProgress(++completedOperations, totalOperations);
                    }
                    _mobileDevice.FileSystem.Directory.Delete(handheldCacheDirectory, true);
                }

                _mobileDevice.FileSystem.Directory.CreateDirectory(handheldCacheDirectory);
                foreach (string dirPath in dirsToCreate)
                {
                    // Device paths are built by replacing the desktop cache path text with the
                    // handheld path, which keeps the same folder layout.
                    _mobileDevice.FileSystem.Directory.CreateDirectory(dirPath.Replace(desktopCacheDirectory, handheldCacheDirectory));
                    UpdateSyncProgress(++completedOperations, totalOperations);
                }

                foreach (string filePath in filesToCopy)
                {
                    string destination = filePath.Replace(desktopCacheDirectory, handheldCacheDirectory);
                    _mobileDevice.Transport.CopyFileToMobileDevice(filePath, destination, true);
                    UpdateSyncProgress(++completedOperations, totalOperations);
                }
                return true;
            }
            catch (JSRapiException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                ProgressState = ProgressState.Error;
                return false;
            }
            catch (IOException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                ProgressState = ProgressState.Error;
                return false;
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread; it ignores the queued context and reads the current
        /// DownloadExtent instead. With no extent it does nothing and raises no event.
        /// </summary>
        private void DoCreateNew(object context)
        {
            if (DownloadExtent != null)
            {
                // Tiles go into a fresh random temp folder, so a failed or canceled download never
                // touches the existing cache.
                string tempDirectory = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                bool backedUp = false;

                if (!Directory.Exists(tempDirectory))
                {
                    Directory.CreateDirectory(tempDirectory);
                }

                try
                {
                    HeaderText = "Creating Basemap Cache";
                    DownloadState = TileCacheDownloadState.CalculatingTiles;
                    ProgressVisible = true;
                    ProgressState = ProgressState.Downloading;
                    bool success = DownloadTiles(LayerManager.ActiveBasemapLayer, DownloadExtent, tempDirectory);

                    if (!success)
                    {
                        // A false result counts as a cancel if CancelDownload had moved the state
                        // to Canceling, and as a failure otherwise; the return still runs the
                        // finally block.
                        ProgressState = ProgressState == ProgressState.Canceling ? ProgressState.Canceled : ProgressState.Error;
                        return;
                    }
                    ProgressState = ProgressState.Copying;

                    // The old cache is backed up only after a successful download, so a failed
                    // download needs no restore.
                    if (CacheExists())
                    {
                        BackupCache();
                        backedUp = true;
                    }
                    CopyLocalDirectoryToLocalDirectory(tempDirectory, _desktopCacheDirectory);
                    ProgressState = ProgressState.CreationComplete;
                }
                catch (IOException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    ProgressState = ProgressState.Error;
                    // A restore is tried only when a backup was made; a failure while restoring is
                    // logged and the state stays Error.
                    if (backedUp)
                    {
                        try
                        {
                            CopyLocalDirectoryToLocalDirectory(_backupDirectory, _desktopCacheDirectory);
                        }
                        catch (IOException restoreEx)
                        {
                            ErrorLogger.Error(restoreEx.Message, restoreEx);
                        }
                    }
                }
                finally
                {
                    // The temp and backup folders are removed in every outcome.
                    if (Directory.Exists(tempDirectory))
                    {
                        Directory.Delete(tempDirectory, true);
                    }

                    if (Directory.Exists(_backupDirectory))
                    {
                        Directory.Delete(_backupDirectory, true);
                    }

                    if (CreationComplete != null)
                    {
                        CreationComplete(this, EventArgs.Empty);
                    }
                    // Makes WPF re-evaluate every CanExecute, because state changed on a worker
                    // thread without any UI input.
                    CommandManager.InvalidateRequerySuggested();
                }
            }
        }

        private void DoSynchronize(object context)
        {
            try
            {
                // ProgressPercent starts from 0 here. On failure CopyCacheToHandheld has already
                // set Error, so only success needs handling.
                SyncInProgress = true;
                HeaderText = "Synchronizing Basemap";
                ProgressVisible = true;
                ProgressState = ProgressState.Synchronizing;
                ProgressPercent = 0F;
                bool success = CopyCacheToHandheld(_desktopCacheDirectory, _mobileCacheDirectory);
                if (success)
                {
                    ProgressState = ProgressState.Synchronized;
                }
            }
            finally
            {
                // The event and the cleared SyncInProgress happen even if the copy throws.
                if (SynchronizationComplete != null)
                {
                    SynchronizationComplete(this, EventArgs.Empty);
                }
                SyncInProgress = false;
                CommandManager.InvalidateRequerySuggested();
            }
        }

        private void DownloadBaseMap()
        {
            var license = _licenseProvider.GetStoredLicense() as AspectLicense;
            // A missing license or the Core level opens the free version dialog and stops before
            // any download.
            if (license == null || license.ProductLevel == AspectProductLevel.Core)
            {
                var freeVersionWindow = new FreeVersionMessageWindow();
                freeVersionWindow.ShowDialog();
                return;
            }
            if (CacheExists())
            {
                MessageBoxResult result = Prompter.ShowYesNoPrompt("The existing basemap cache will be overwritten. Would you like to proceed?", "Overwrite Existing Basemap Cache", MessageBoxImage.Question);
                // Overwriting an existing cache needs confirmation; any answer other than Yes
                // leaves everything as it is.
                if (result == MessageBoxResult.Yes)
                {
                    ThreadPool.QueueUserWorkItem(DoCreateNew, DownloadExtent);
                }
            }
            else
            {
                ThreadPool.QueueUserWorkItem(DoCreateNew, DownloadExtent);
            }
        }

        private bool DownloadTiles(Layer layer, Envelope extent, string outputDirectory)
        {
            // Bing layers and ArcGIS tiled map service layers each get their own proxy; any other
            // layer type returns false, which DoCreateNew reports as Error.
            var bingLayer = layer as TileLayer;
            if (bingLayer != null)
            {
                var layerType = TileLayer.LayerType.Aerial;
                // LayerStyle is read through the application dispatcher so that the layer is
                // accessed on the UI thread, because this method runs on a worker.
                Application.Current.Dispatcher.Invoke(new Func<TileLayer.LayerType>(() => layerType = bingLayer.LayerStyle));
                var proxy = new BingTileCacheServiceProxy(layerType, bingLayer.Token);
                return DownloadWithProxy(proxy, extent, outputDirectory);
            }

            var arcGISLayer = layer as ArcGISTiledMapServiceLayer;
            if (arcGISLayer != null)
            {
                var proxy = new ArcGISOnlineTileCacheServiceProxy(arcGISLayer.Url);
                return DownloadWithProxy(proxy, extent, outputDirectory);
            }

            return false;
        }

        private bool DownloadWithProxy(TileCacheServiceProxy proxy, Envelope extent, string outputDirectory)
        {
            // Each run creates a new downloader and stores it in the field, where CancelDownload
            // can reach it.
            _tileCacheDownloader = new LocalTileCacheDownloader(proxy, new FileEx(), new DirectoryEx());
            _tileCacheDownloader.ProgressChanged += OnDownloadProgressChanged;
            try
            {
                return _tileCacheDownloader.DownloadCache(outputDirectory, extent, -1, -1);
            }
            catch (Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                return false;
            }
            finally
            {
                // The handler is detached in every outcome so the finished downloader no longer
                // updates this view model.
                _tileCacheDownloader.ProgressChanged -= OnDownloadProgressChanged;
            }
        }

        private void OnDownloadProgressChanged(object sender, TileCacheDownloadProgressEventArgs e)
        {
            // Copies each progress report into the bound properties that the progress window
            // shows.
            ProgressPercent = e.PercentCompleted;
            DownloadedTiles = e.DownloadedTiles;
            RemainingTiles = e.RemainingTiles;
            DownloadState = e.DownloadState;
        }

        private void Synchronize()
        {
            // Returns at once; the copy runs on a thread-pool thread.
            ThreadPool.QueueUserWorkItem(DoSynchronize);
        }

        private void UpdateSyncProgress(int completedOperations, int totalOperations)
        {
            // For example, 3 of 12 operations gives 25. It is called only after an increment, so
            // totalOperations is at least 1 and never divides by zero.
            ProgressPercent = ((float)completedOperations / (float)totalOperations) * 100;
        }

        #endregion Methods 
    }
}
