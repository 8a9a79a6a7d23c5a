/*
 * Runs the software-update page. When the page is created, and on refresh, a background task reads
 * the stored license, maps its product level to how far the application may upgrade, and asks the
 * license provider for a newer build. An update that is found can be downloaded into a temp folder
 * for its version and installed, after which the application shuts down. Flags for the version
 * check, download and install gate the commands and navigation, and the check and download flags
 * also answer shutdown-confirmation messages.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Common;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Updates;
using SELVEREN.Common.Web;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class UpdateViewModel : PageViewModel
    {
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        private readonly Preferences _preferences;
        private string _availableVersion;
        private bool _downloadInProgress;
        private string _downloadPath;
        private double _downloadProgressPercent;
        private DownloadableSoftwareUpdate _downloadableSoftwareUpdate;
        private string _errorText;
        private bool _installAvailable;
        private ICommand _installCommand;
        private bool _installInProgress;
        private bool _lookForDevelopmentUpdates;
        private ICommand _refreshVersionCommand;
        private string _statusText;
        private ICommand _toggleDownloadCommand;
        private bool _updateAvailable;
        private bool _versionCheckInProgress;
        private JsVersion _runningVersion;

        /// <summary>
        /// The license provider is the one bound under the name "Volume". Both dependencies are
        /// required.
        /// </summary>
        public UpdateViewModel([Named("Volume")] LicenseProvider<AspectLicense> licenseProvider,
                               Preferences preferences)
            : base(true)
        {
            if (licenseProvider == null)
            {
                throw new ArgumentNullException("licenseProvider");
            }

            if (preferences == null)
            {
                throw new ArgumentNullException("preferences");
            }

            _licenseProvider = licenseProvider;
            _preferences = preferences;


            // Subscribes to NotificationMessageAction<bool> messages on the default messenger. The
            // handler answers only the shutdown-confirmation notification.
            Messenger.Default.Register<NotificationMessageAction<bool>>(this, HandleNotificationMessageAction);

            // Read before the check starts, since the check's task reads it.
            _runningVersion = JsVersion.FromFileVersion(Assembly.GetExecutingAssembly());

            // In the designer no check runs, so no license or network access happens there.
            if (!IsInDesignMode)
            {
                CheckForUpdate();
            }
        }

        public string AvailableVersion
        {
            get { return _availableVersion; }
            set
            {
                _availableVersion = value;
                RaisePropertyChanged("AvailableVersion");
            }
        }

        /// <summary>
        /// Taken from the running assembly's file version, read in the constructor.
        /// </summary>
        public string CurrentVersion
        {
            get { return _runningVersion.SemanticVersion; }
        }

        public bool DownloadInProgress
        {
            get { return _downloadInProgress; }
            set
            {
                _downloadInProgress = value;
                RaisePropertyChanged("DownloadInProgress");
            }
        }

        public double DownloadProgressPercent
        {
            get { return _downloadProgressPercent; }
            set
            {
                _downloadProgressPercent = value;
                RaisePropertyChanged("DownloadProgressPercent");
            }
        }

        public string ErrorText
        {
            get { return _errorText; }
            set
            {
                _errorText = value;
                RaisePropertyChanged("ErrorText");
            }
        }

        public bool InstallAvailable
        {
            get { return _installAvailable; }
            private set
            {
                _installAvailable = value;
                RaisePropertyChanged("InstallAvailable");
            }
        }

        public ICommand InstallCommand
        {
            get { return _installCommand ?? (_installCommand = new RelayCommand(Install, CanInstall)); }
        }

        public bool InstallInProgress
        {
            get { return _installInProgress; }
            set
            {
                _installInProgress = value;
                RaisePropertyChanged("InstallInProgress");
            }
        }

        public ICommand RefreshVersionCommand
        {
            get { return _refreshVersionCommand ?? (_refreshVersionCommand = new RelayCommand(RefreshVersion, CanRefreshVersion)); }
        }

        public string StatusText
        {
            get { return _statusText; }
            private set
            {
                _statusText = value;
                RaisePropertyChanged("StatusText");
            }
        }

        public ICommand ToggleDownloadCommand
        {
            get
            {
                return _toggleDownloadCommand ?? (_toggleDownloadCommand = new RelayCommand(ToggleDownload, CanToggleDownload));
            }
        }

        public bool UpdateAvailable
        {
            get { return _updateAvailable; }
            set
            {
                _updateAvailable = value;
                RaisePropertyChanged("UpdateAvailable");
            }
        }

        public bool VersionCheckInProgress
        {
            get { return _versionCheckInProgress; }
            set
            {
                _versionCheckInProgress = value;
                RaisePropertyChanged("VersionCheckInProgress");
            }
        }

        /// <summary>
        /// Leaving the page is blocked while any of the three operations is running.
        /// </summary>
        public override bool CanNavigateAway()
        {
            return !DownloadInProgress && !VersionCheckInProgress && !InstallInProgress;
        }

        /// <summary>
        /// InstallAvailable is tested first, so the Version parsing below never receives the "No
        /// newer versions available." text, which would not parse.
        /// </summary>
        private bool CanInstall()
        {
            if (!InstallAvailable || VersionCheckInProgress || DownloadInProgress)
            {
                return false;
            }

            var availableVersion = new Version(AvailableVersion);
            var currentVersion = new Version(CurrentVersion);

            // Install is offered only for a strictly newer version. For example, 2.1.0 over 2.0.5
            // passes, but equal versions do not.
            return currentVersion < availableVersion;
        }

        private bool CanRefreshVersion()
        {
            return !DownloadInProgress && !VersionCheckInProgress && !InstallInProgress;
        }

        private bool CanToggleDownload()
        {
            if (VersionCheckInProgress || InstallInProgress)
            {
                return false;
            }

            // Enabled while a download runs, so it can be cancelled, or when an update is
            // available, so one can be started.
            return DownloadInProgress || UpdateAvailable;
        }

        private void CheckForUpdate()
        {
            // Captured on the calling thread before the task starts, so command requery can later
            // be posted back to that context.
            var context = TaskScheduler.FromCurrentSynchronizationContext();

            Task.Factory.StartNew(() =>
                                  {
                                      InstallAvailable = false;
                                      ErrorText = string.Empty;
                                      StatusText = "Checking software license...";
                                      VersionCheckInProgress = true;
                                      try
                                      {
                                          _downloadableSoftwareUpdate = null;
                                          LicenseProvision<AspectLicense> licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);

                                          // Without a license the lookup is skipped and
                                          // _downloadableSoftwareUpdate stays null, which leads to
                                          // the "No newer versions available." result.
                                          if (licenseProvision.License != null)
                                          {
                                              // Patch is the default limit. ProClient raises it to
                                              // Minor and ServerPublished raises it to Major.
                                              AllowedUpgradeLevel allowedUpgradeLevel = AllowedUpgradeLevel.Patch;

                                              if (licenseProvision.License.ProductLevel == AspectProductLevel.ProClient)
                                              {
                                                  allowedUpgradeLevel = AllowedUpgradeLevel.Minor;
                                              }
                                              else if (licenseProvision.License.ProductLevel == AspectProductLevel.ServerPublished)
                                              {
                                                  allowedUpgradeLevel = AllowedUpgradeLevel.Major;
                                              }

                                              // The build number becomes the fourth Version
                                              // component.
                                              var version = new Version(_runningVersion.Major, _runningVersion.Minor, _runningVersion.Patch, _runningVersion.BuildNumber);
                                              _downloadableSoftwareUpdate = _licenseProvider.GetAvailableSoftwareUpdate(version, allowedUpgradeLevel, _preferences.LicenseSource);
                                          }

                                          if (_downloadableSoftwareUpdate != null)
                                          {
                                              AvailableVersion = _downloadableSoftwareUpdate.Version.ToString();
                                              UpdateAvailable = true;

                                              _downloadPath = Path.Combine(Path.GetTempPath(), "Aspect-Updates", AvailableVersion);

                                              // Install can be available straight away if the
                                              // update reports it can already install from that
                                              // folder.
                                              InstallAvailable = _downloadableSoftwareUpdate.CanInstall(_downloadPath);
                                          }
                                          else
                                          {
                                              AvailableVersion = "No newer versions available.";
                                              _downloadPath = string.Empty;
                                              InstallAvailable = false;
                                          }
                                      }
                                      catch (WebServerUnavailableException)
                                      {
                                          // Only an unavailable server is handled here. In that
                                          // case the current version is shown as the available
                                          // one.
                                          ErrorText = "The update server is unavailable.";
                                          AvailableVersion = CurrentVersion;
                                          _downloadPath = string.Empty;
                                          InstallAvailable = false;
                                      }
                                      finally
                                      {
                                          // Runs whether the check succeeded or threw, so the
                                          // in-progress flag is cleared either way. The command
                                          // requery is posted to the captured context because
                                          // CommandManager belongs to the UI thread.
                                          VersionCheckInProgress = false;
                                          StatusText = string.Empty;
                                          Task.Factory.StartNew(CommandManager.InvalidateRequerySuggested, CancellationToken.None, TaskCreationOptions.None, context);
                                      }
                                  }).ContinueWith(result =>
                                                  {
                                                      // Runs only when the task faulted, which means an
                                                      // exception other than WebServerUnavailableException
                                                      // escaped. When there is exactly one inner
                                                      // exception, its message is shown.
                                                      if (result.Exception != null && result.Exception.InnerExceptions != null && result.Exception.InnerExceptions.Count == 1)
                                                      {
                                                          StatusText = string.Format("An error occurred while checking for a newer version: {0}", result.Exception.InnerExceptions[0].Message);
                                                      }
                                                      else
                                                      {
                                                          StatusText = "An error occurred while checking for a newer version";
                                                      }
                                                  }, TaskContinuationOptions.OnlyOnFaulted);
        }

        private void HandleNotificationMessageAction(NotificationMessageAction<bool> message)
        {
            // The reply is true while a download or a version check is running.
            if (message.Notification == Messages.Notifications.ConfirmShutdown)
            {
                message.Execute(DownloadInProgress || VersionCheckInProgress);
            }
        }

        private void Install()
        {
            // StartInstall uses the same folder the check and the download used. If the install
            // fails to start, the application keeps running and shows an error.
            if (_downloadableSoftwareUpdate.StartInstall(_downloadPath))
            {
                // successfully started the install, so shutdown the application.
                ShutdownService.ForceShutdown();
            }
            else
            {
                ErrorText = "The install was unable to start.";
                StatusText = string.Empty;
            }
        }

        /// <summary>
        /// Handles DownloadComplete. Install availability is worked out again from the download
        /// folder, progress is reset, and command states are refreshed.
        /// </summary>
        private void OnDownloadComplete(object sender, EventArgs e)
        {
            DownloadInProgress = false;
            InstallAvailable = _downloadableSoftwareUpdate.CanInstall(_downloadPath);
            StatusText = string.Empty;
            ErrorText = string.Empty;
            DownloadProgressPercent = 0;
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Clears the download state and shows the exception's message. Install stays unavailable.
        /// </summary>
        private void OnDownloadError(object sender, ExceptionEventArgs e)
        {
            DownloadInProgress = false;
            InstallAvailable = false;
            StatusText = string.Empty;
            ErrorText = string.Format("An error occurred while attempting to download the update: {0}", e.Exception.Message);
            DownloadProgressPercent = 0;
            CommandManager.InvalidateRequerySuggested();
        }

        private void OnDownloadProgressChanged(object sender, ProgressEventArgs e)
        {
            // The update object supplies both the status text and the percentage.
            StatusText = e.Status;
            DownloadProgressPercent = e.ProgressPercent;
        }

        private void RefreshVersion()
        {
            CheckForUpdate();
        }

        private void ToggleDownload()
        {
            if (DownloadInProgress)
            {
                if (_downloadableSoftwareUpdate != null)
                {
                    // The handlers are detached before cancelling, so a late progress, completion
                    // or error event from the cancelled download does not change this page's
                    // state.
                    _downloadableSoftwareUpdate.DownloadProgressChanged -= OnDownloadProgressChanged;
                    _downloadableSoftwareUpdate.DownloadComplete -= OnDownloadComplete;
                    _downloadableSoftwareUpdate.DownloadError -= OnDownloadError;
                    _downloadableSoftwareUpdate.CancelDownloadAsync();
                }

                DownloadProgressPercent = 0.0;
                DownloadInProgress = false;
                InstallAvailable = false;
                StatusText = string.Empty;
            }
            else
            {
                // With no update from the last check, nothing starts. CanToggleDownload normally
                // keeps this branch from being reached.
                if (_downloadableSoftwareUpdate != null)
                {
                    // The handlers are attached before DownloadAsync starts, so no early progress
                    // or completion event is missed.
                    _downloadableSoftwareUpdate.DownloadProgressChanged += OnDownloadProgressChanged;
                    _downloadableSoftwareUpdate.DownloadComplete += OnDownloadComplete;
                    _downloadableSoftwareUpdate.DownloadError += OnDownloadError;

                    DownloadInProgress = true;
                    StatusText = "Starting download...";
                    _downloadableSoftwareUpdate.DownloadAsync(_downloadPath);
                }
            }
        }
    }
}
