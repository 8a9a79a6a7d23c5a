/*
 * Runs application startup for the loading page and then sends the user to the main menu or the
 * licensing page. The constructor subscribes to messenger notifications, and a Reload notification
 * starts a background task. That task runs LoadApplication, which checks for the device manager,
 * prepares the working directories, loads preferences, refreshes projects and makes sure a catalog
 * exists. It then resolves the license provision and picks the next page. Any UI work from that
 * task is queued on the TaskScheduler captured when the Reload message arrives. Faults the task
 * does not catch go to HandleError, which logs them and forces a shutdown.
 */
using System;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Web;
using SELVEREN.MobileBridge;
using System.Windows.Controls;
using Ninject;

using SELVEREN.Aspect.Desktop.Views;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using Resources = SELVEREN.Aspect.Properties.Resources;

    public class LoadingViewModel : PageViewModel
    {
        /// <summary>
        /// Built once when the type is initialised. ProjectListViewModel filters catalogs by this
        /// exact name for Free licenses, so a catalog created under a different name would be
        /// hidden from those users.
        /// </summary>
        public static readonly string DefaultCatalogName = "Default " + Resources.MapObjectIdentifierPlural + " Catalog";

        private readonly CatalogManager _catalogManager;
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        private readonly ProjectManager _projectManager;
        private string _status;

        /// <summary>
        /// The three dependencies are required, and a null one throws before anything is
        /// registered.
        /// </summary>
        public LoadingViewModel(ProjectManager projectManager, CatalogManager catalogManager,
                                [Named("Volume")] LicenseProvider<AspectLicense> licenseProvider)
            : base(false)
        {
            if (projectManager == null)
                throw new ArgumentNullException("projectManager");

            if (catalogManager == null)
                throw new ArgumentNullException("catalogManager");

            if (licenseProvider == null)
                throw new ArgumentNullException("licenseProvider");

            _projectManager = projectManager;
            _catalogManager = catalogManager;
            _licenseProvider = licenseProvider;

            // Every NotificationMessage reaches HandleNotificationMessage for as long as this
            // registration stays in place. The handler acts only on Reload.
            Messenger.Default.Register<NotificationMessage>(this, HandleNotificationMessage);
        }

        public string StatusText
        {
            get { return _status; }
            // The background load task assigns this property. Raising PropertyChanged on each set
            // is what makes the status label update.
            private set
            {
                _status = value;

                RaisePropertyChanged("StatusText");
            }
        }

        /// <summary>
        /// Always false, so navigation cannot leave this page. It is left only through the
        /// NavigateRequest messages sent from the load task.
        /// </summary>
        public override bool CanNavigateAway()
        {
            return false;
        }

        /// <summary>
        /// Attached with OnlyOnFaulted, so task.Exception is normally set. Only the first inner
        /// exception is logged, and the shutdown runs in every case.
        /// </summary>
        private static void HandleError(Task task)
        {
            if (task.Exception != null)
            {
                // Log an error and close the application - we can't get past this point if Windows Mobile Device Center isn't installed
                ErrorLogger.Fatal(task.Exception.InnerExceptions[0].Message, task.Exception.InnerExceptions[0]);
            }

            ShutdownService.ForceShutdown("An error occurred while loading the application.");
        }

        /// <summary>
        /// Returns at once when the device manager is present. Otherwise it only queues the prompt
        /// on the given scheduler and does not wait, so LoadApplication goes on to
        /// VerifyDirectories while the prompt is pending.
        /// </summary>
        private static void VerifyActiveSyncInstall(TaskScheduler uiContext)
        {
            if (WindowsMobileDeviceCenter.IsInstalled)
                return;

            // In this case, we need to show a dialog box telling the user to download the device manager.

            // This needs to be done on a background thread to prevent a dead lock if the application isn't fully loaded.
            Task.Factory.StartNew(() =>
            {
                // Picks which device manager to name: one name on Windows XP and another on every
                // other system.
                string deviceManagerName = (Windows.OperatingSystemName == OperatingSystemName.WindowsXP) ? "ActiveSync" : "Windows Mobile Device Center";
                string messageText = string.Format("{0} must be installed before {1} can be used. Would you like to visit the web site to download and install {0} now?", deviceManagerName, Resources.ProductName);
                string caption = string.Format("{0} required", deviceManagerName);

                // Starts as No, so no web page opens unless a recipient of the dialog message
                // calls the callback with Yes.
                MessageBoxResult result = MessageBoxResult.No;

                Messenger.Default.Send(new DialogMessage(
                                           messageText, mbr => { result = mbr; }) { Caption = caption, Button = MessageBoxButton.YesNo }, Notifications.NotifyUser);

                if (result == MessageBoxResult.Yes)
                {
                    System.Diagnostics.Process.Start(WindowsMobileDeviceCenter.GetInstallUrl());
                }

                // Shuts down whichever button was chosen, because loading cannot continue without
                // the device manager.
                ShutdownService.ForceShutdown();
            }, CancellationToken.None, TaskCreationOptions.None, uiContext);
        }

        /// <summary>
        /// Handles Settings, DesktopProjects, DesktopCatalogs and DemoPath in that order. A missing
        /// directory is created and given permissions, and a permission failure is wrapped in a
        /// LoadingException. Write access is then checked whether or not the directory was just
        /// created. The first failure throws, and the directories after it are left unchecked.
        /// </summary>
        private static void VerifyDirectories()
        {
            // One FileSecurity instance is reused for every directory.
            var security = new FileSecurity();

            if (!Directory.Exists(Locations.Settings))
            {
                Directory.CreateDirectory(Locations.Settings);

                try
                {
                    security.SetPermissions(Locations.Settings);
                }
                catch (FileSecurityException ex)
                {
                    throw new LoadingException(string.Format("{1} was unable to set read and write permissions on {0}.", Locations.Settings, Resources.ProductName), ex);
                }
            }

            // This check also covers directories that already existed and may have been created by
            // another account.
            if (!security.DoesUserHaveWriteAccess(Locations.Settings))
            {
                throw new LoadingException(string.Format("{1} does not have proper permissions for {0}.  Read and write access is required in order to continue.", Locations.Settings, Resources.ProductName));
            }

            if (!Directory.Exists(Locations.DesktopProjects))
            {
                Directory.CreateDirectory(Locations.DesktopProjects);

                try
                {
                    security.SetPermissions(Locations.DesktopProjects);
                }
                catch (FileSecurityException ex)
                {
                    throw new LoadingException(string.Format("{1} was unable to set read and write permissions on {0}.", Locations.DesktopProjects, Resources.ProductName), ex);
                }
            }

            if (!security.DoesUserHaveWriteAccess(Locations.DesktopProjects))
            {
                throw new LoadingException(string.Format("{1} does not have proper permissions for {0}. Read and write access is required in order to continue.", Locations.DesktopProjects, Resources.ProductName));
            }

            if (!Directory.Exists(Locations.DesktopCatalogs))
            {
                Directory.CreateDirectory(Locations.DesktopCatalogs);

                try
                {
                    security.SetPermissions(Locations.DesktopCatalogs);
                }
                catch (FileSecurityException ex)
                {
                    throw new LoadingException(string.Format("{1} was unable to set read and write permissions on {0}.", Locations.DesktopCatalogs, Resources.ProductName), ex);
                }
            }

            if (!security.DoesUserHaveWriteAccess(Locations.DesktopCatalogs))
            {
                throw new LoadingException(string.Format("{1} does not have proper permissions for {0}. Read and write access is required in order to continue.", Locations.DesktopCatalogs, Resources.ProductName));
            }

            if (!Directory.Exists(Locations.DemoPath))
            {
                Directory.CreateDirectory(Locations.DemoPath);

                try
                {
                    security.SetPermissions(Locations.DemoPath);
                }
                catch (FileSecurityException ex)
                {
                    throw new LoadingException(string.Format("{1} was unable to set read and write permissions on {0}.", Locations.DemoPath, Resources.ProductName), ex);
                }
            }

            if (!security.DoesUserHaveWriteAccess(Locations.DemoPath))
            {
                throw new LoadingException(string.Format("{1} does not have proper permissions for {0}. Read and write access is required in order to continue.", Locations.DemoPath, Resources.ProductName));
            }
        }

        /// <summary>
        /// TaskScheduler.FromCurrentSynchronizationContext must run on the thread that has the
        /// dispatcher's context, which is why it is captured here before the work moves to the
        /// background.
        /// </summary>
        private void HandleNotificationMessage(NotificationMessage message)
        {
            if (message.Notification == Notifications.Reload)
            {
                // We need to exectute this task on the UI thread.  If we try to change the StatusText property during the load
                // operation (a context switch), an exception is thrown because we were on the background thread. I resolve this
                // issue by capturing the TaskScheduler from the Dispatcher.
                TaskScheduler context = TaskScheduler.FromCurrentSynchronizationContext();
                // Runs the whole startup off the UI thread. The ContinueWith at the end catches
                // any exception that is not handled inside.
                Task.Factory.StartNew(() =>
                {
                    try
                    {
                        // Only a LoadingException is caught here. Any other exception from the
                        // verify steps faults the task and reaches HandleError.
                        LoadApplication(context);
                    }
                    catch (LoadingException ex)
                    {
                        // Close the application with the loading error.
                        string errorMessage = string.Format(
                            "{1} encountered an error while loading and will now close: {0}",
                            ex.Message, Resources.ProductName);

                        // Queued on the UI scheduler, because a forced shutdown has to run on the
                        // dispatcher thread.
                        Task.Factory.StartNew(() =>
                        {
                            ShutdownService.ForceShutdown(errorMessage);
                        }, CancellationToken.None, TaskCreationOptions.None, context);
                    }

                    StatusText = "Verifying license...";

                    // Validate the license if Server is available, fall back to cached stored validation if not
                    LicenseProvision<AspectLicense> licenseProvision;

                    // The stored license decides whether the server is contacted at all.
                    AspectLicense storedLicense = _licenseProvider.GetStoredLicense();

                    try
                    {
                        // Only paid product levels ask for server validation (true). A null
                        // license, Free or TimeLimitedFree uses the cached result (false), so a
                        // Free install never contacts the server.
                        if (storedLicense != null && storedLicense.ProductLevel != AspectProductLevel.Free && storedLicense.ProductLevel != AspectProductLevel.TimeLimitedFree)
                        {
                            // This is an actual license and should attempt to validate against the server.
                            licenseProvision = _licenseProvider.GetStoredLicenseProvision(true);
                        }
                        else
                        {
                            // There is no license or a free license so there is no need to go to the server.
                            licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);
                        }
                    }
                    catch (WebServerUnavailableException)
                    {
                        // When the server is unreachable, the cached validation is used instead of
                        // failing the load.
                        licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);
                    }

                    // DEMO Mode check if it has expired
                    if (storedLicense != null && storedLicense.ProductLevel == AspectProductLevel.TimeLimitedFree)
                    {
                        var settings = new DemoSettings(Locations.DemoSettingsFile);
                        // The result is cast to the private enum below. Only the value
                        // DemoLicenseExpired is acted on.
                        DemoLicenseStatus demoStatus = (DemoLicenseStatus)settings.HasDemoLicenseExpired(settings);

                        if (demoStatus == DemoLicenseStatus.DemoLicenseExpired)
                        {
                            Task.Factory.StartNew(() =>
                            {
                                var dialog = new DialogMessage("The Demo license has expired. Contact Velviza Systems to renew the license.", null)
                                {
                                    Button = MessageBoxButton.OK
                                };
                                Messenger.Default.Send(dialog, Notifications.NotifyUser);
                                Messenger.Default.Send(NavigationRequest.Licensing, "NavigateRequest");
                            }, CancellationToken.None, TaskCreationOptions.None, context);

                            // Returning here skips the remaining checks, so an expired demo ends
                            // on the licensing page instead of the main menu.
                            return;
                        }
                    }

                    // Expired License
                    if (licenseProvision.LicenseState == LicenseState.Expired)
                    {
                        // The dialog and Application.Current.Shutdown run on the UI scheduler,
                        // because shutting down needs the dispatcher thread.
                        Task.Factory.StartNew(() =>
                        {
                            var dialog = new DialogMessage("The specified serial number belongs to a license that has expired. Contact Velviza Systems to renew the license.", null)
                            {
                                Button = MessageBoxButton.OK
                            };
                            Messenger.Default.Send(dialog, Notifications.NotifyUser);

                            Application.Current.Shutdown();
                        }, CancellationToken.None, TaskCreationOptions.None, context);
                    }

                    // Show Time limited free
                    if (storedLicense != null && storedLicense.ProductLevel == AspectProductLevel.TimeLimitedFree && storedLicense.Expiration != null)
                    {
                        string demoMessage = string.Format("Warning - Time Limited Demo Version{1}{1}Demo Version will expire: {0}",
                                                    storedLicense.Expiration.Value.ToShortDateString(), Environment.NewLine);

                        // BeginInvoke does not block this task, so navigation below can be sent
                        // while the modal warning is still open.
                        Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            var messageWindow = new FreeVersionMessageWindow
                            {
                                Message = demoMessage,
                                Title = Resources.ProductName,
                                Topmost = true
                            };

                            messageWindow.ShowDialog();
                        }));
                    }

                    // Run Aspect
                    if (licenseProvision.LicenseState == LicenseState.Licensed ||
                        (storedLicense != null && (storedLicense.ProductLevel == AspectProductLevel.Free || storedLicense.ProductLevel == AspectProductLevel.TimeLimitedFree)))
                    {
                        // Launch main menu
                        Task.Factory.StartNew(() =>
                        {
                            Messenger.Default.Send(NavigationRequest.MainMenu, "NavigateRequest"); }
                            , CancellationToken.None, TaskCreationOptions.None, context);
                        return;
                    }

                    // Licensing
                    if (licenseProvision.LicenseState == LicenseState.Unlicensed)
                    {
                        // Launch licensing
                        Task.Factory.StartNew(() =>
                        {
                            Messenger.Default.Send(NavigationRequest.Licensing, "NavigateRequest");
                        }, CancellationToken.None, TaskCreationOptions.None, context);
                    }
                }).ContinueWith(HandleError, TaskContinuationOptions.OnlyOnFaulted);
            }
        }

        /// <summary>
        /// The order matters. Directories must exist before preferences can move the project path,
        /// and projects and catalogs are refreshed only after LoadPreferences has set the managers'
        /// paths.
        /// </summary>
        private void LoadApplication(TaskScheduler uiScheduler)
        {
            StatusText = "Loading...";
            VerifyActiveSyncInstall(uiScheduler);
            VerifyDirectories();
            LoadPreferences();
            VerifyProjectIntegrity();
            VerifyCatalogIntegrity();
        }

        /// <summary>
        /// A missing file gets its directory created and defaults written to it. An existing file
        /// is sanitised and then deserialised. Any exception on that path is logged and the file is
        /// overwritten with defaults, so a corrupt file never stops startup.
        /// </summary>
        private void LoadPreferences()
        {
            Preferences preferences;
            var xmlSerializer = new XmlSerializer<Preferences>();

            if (!File.Exists(Locations.PreferencesPath))
            {
                if (!Directory.Exists(Path.GetDirectoryName(Locations.PreferencesPath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(Locations.PreferencesPath));
                }
                preferences = Preferences.Default;
                preferences.Serialize(xmlSerializer, Locations.PreferencesPath);
            }
            else
            {
                try
                {
                    Preferences.Sanitize(Locations.PreferencesPath);
                    preferences = xmlSerializer.Deserialize(Locations.PreferencesPath);
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    preferences = Preferences.Default;
                    preferences.Serialize(xmlSerializer, Locations.PreferencesPath);
                }
            }

            // A null or empty ProjectDataPath keeps the current Locations.DesktopProjects and
            // manager paths.
            if (!String.IsNullOrEmpty(preferences.ProjectDataPath))
            {
                Locations.DesktopProjects = preferences.ProjectDataPath;
                // ActiveCatalogsDirectory and ActiveProjectDirectory are read only after
                // DesktopProjects has been reassigned.
                _catalogManager.CatalogPath = Locations.ActiveCatalogsDirectory;
                _projectManager.ProjectPath = Locations.ActiveProjectDirectory;
            }

            // Sent even when nothing changed. ProjectListViewModel handles it by pointing its sync
            // manager at Locations.DesktopProjects.
            Messenger.Default.Send(new NotificationMessage(Notifications.UpdateLocation));
        }

        /// <summary>
        /// A default catalog is created only when no catalog exists at all.
        /// </summary>
        private void VerifyCatalogIntegrity()
        {
            _catalogManager.RefreshCatalogs();
            if (_catalogManager.ExistingCatalogs.Count == 0)
            {
                var info = CatalogInfo.New();
                info.Name = DefaultCatalogName;
                info.CreatedBy = Resources.ProductName;

                // Create the database and then load it up and set the catalog as active so it can import.
                CatalogFactory.CreateCatalog(info, StorageEngine.SqlCE);

                // The refresh is needed before LoadPartCatalog, so that the new catalog can be
                // found by its Id.
                _catalogManager.RefreshCatalogs();
                _catalogManager.LoadPartCatalog(info.Id);

                var loader = new MasterCatalogDefaultLoader(_catalogManager.CurrentCatalog.Storage);

                loader.LoadData();
                // Unloading afterwards leaves no catalog active when startup finishes.
                _catalogManager.UnloadCurrentCatalog();
            }
        }

        private void VerifyProjectIntegrity()
        {
            _projectManager.RefreshProjects();
        }

        #region Nested type: DemoLicenseStatus

        /// <summary>
        /// Numbering starts at 1 to match the integer cast from HasDemoLicenseExpired.
        /// </summary>
        private enum DemoLicenseStatus
        {
            NotUsingDemoLicense = 1,
            UsingDemoLicense = 2,
            DemoLicenseExpired = 3
        }

        #endregion
    }
}
