/*
 * Starts and shuts down the mobile application as a single instance. Run takes a named mutex and
 * prepares the settings folder, hardware key and splash screen. It then resolves project, catalog
 * and license services from the Ninject kernel, enforces demo expiry and a catalog filter, makes
 * sure the handheld parts catalog exists and is usable, wires GPS logging and runs the main form.
 * CleanUp is reached from Run's finally block or from the unhandled-exception handler; it disposes
 * services, restores the hardware key and releases the mutex, guarded by a flag set after the
 * disposals. Power notifications reopen the GPS connection when the backlight comes back on.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Gps;
using SELVEREN.Common.Serialization;
using Microsoft.Win32;
using Ninject;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Power;
using PowerState = SELVEREN.Common.Power.PowerState;
using SELVEREN.Aspect.Symbology;
using log4net;

namespace SELVEREN.Aspect.Mobile
{
    public static class Runner
    {
        private const string MutexName = "AspectMutex";

        /// <summary>
        /// Set once CleanUp has disposed the services, so a later call from Run's finally block or
        /// from the exception handler does nothing.
        /// </summary>
        private static bool _cleanedUp;

        /// <summary>
        /// Logger named GPS, assigned in ConfigureGps before any GPS handler is attached, since
        /// every handler writes to it.
        /// </summary>
        private static ILog _gpsLogger;

        /// <summary>
        /// Handle from CreateMutex, or null when this process does not own the single-instance
        /// mutex; ReleaseMutex ignores both null and zero.
        /// </summary>
        private static IntPtr? _mutex;

        private static PowerNotifier _powerNotifier;

        /// <summary>
        /// Last power state seen. It starts as BackLightOn, so an initial BackLightOn event is
        /// ignored, and only a return to BackLightOn after some other state reopens the GPS.
        /// </summary>
        private static PowerState _currentPowerState = PowerState.BackLightOn;

        public static IKernel NinjectKernel
        {
            get { return ViewModelLocator.Kernel; }
        }

        #region Public Methods

        public static void EnablePowerNotification()
        {
            // Power Notifier is *static* member.
            // Only one instance should be created for whole application.
            if (_powerNotifier != null)
                return;

            _powerNotifier = new PowerNotifier();
            // The handler is attached before Enable so it is in place before notifications start.
            _powerNotifier.PowerStateChanged += OnPowerStateChanged;
            _powerNotifier.Enable();
        }

        /// <summary>
        /// Edits the current user's ControlPanel\Keybd\PressRelease\6 registry key: disabling
        /// writes ScanCode 0x53, and enabling deletes ScanCode if present. A missing key means no
        /// change, and any exception is logged rather than rethrown. Run disables the key at
        /// startup and CleanUp enables it again.
        /// </summary>
        public static void EnableRotateHardwareKey(bool enabled)
        {
            try
            {
                var key = Registry.CurrentUser;

                using (key =
                    key.OpenSubKey(@"ControlPanel\Keybd\PressRelease\6", true))
                {
                    if (key == null)
                        return;

                    if (enabled)
                    {
                        if (key.GetValue("ScanCode") != null)
                            key.DeleteValue("ScanCode");
                        return;
                    }

                    key.SetValue("ScanCode", 0x53);
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
            }
        }

        /// <summary>
        /// Returns a multi-line text report of GlobalMemoryStatus values, written to the startup
        /// log and after out-of-memory failures.
        /// </summary>
        public static string GetMemoryStatus()
        {
            var memInfo = new MEMORYSTATUS();
            // The structure's length field must hold its own size before the native call fills it
            // in.
            memInfo.dwLength = Marshal.SizeOf(memInfo);
            NativeMethods.GlobalMemoryStatus(ref memInfo);

            var sb = new System.Text.StringBuilder();
            sb.Append("Memory Load = ");
            sb.Append(memInfo.dwMemoryLoad + "%");
            sb.AppendLine();
            sb.Append("Total RAM = ");
            // The #,##0 format adds group separators, so 1048576 prints as 1,048,576 under a
            // culture that uses commas.
            sb.Append(memInfo.dwTotalPhys.ToString("#,##0"));
            sb.AppendLine();
            sb.Append("Available RAM = ");
            sb.Append(memInfo.dwAvailPhys.ToString("#,##0"));
            sb.AppendLine();
            sb.Append("Total Page = ");
            sb.Append(memInfo.dwTotalPageFile.ToString("#,##0"));
            sb.AppendLine();
            sb.Append("Available Page = ");
            sb.Append(memInfo.dwAvailPageFile.ToString("#,##0"));
            sb.AppendLine();
            sb.Append("Total Virt = ");
            sb.Append(memInfo.dwTotalVirtual.ToString("#,##0"));
            sb.AppendLine();
            sb.Append("Available Virt = ");
            sb.Append(memInfo.dwAvailVirtual.ToString("#,##0"));
            return sb.ToString();
        }

        /// <summary>
        /// Launches the field guide file; a failure is shown in a message box rather than thrown.
        /// </summary>
        public static void OpenFieldGuide()
        {
            try
            {

                Process.Start(Locations.MobileFieldGuide, string.Empty);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, Properties.Resources.ProductName);
            }

        }

        public static void Run()
        {
            try
            {
                // When another instance is running or the mutex call fails, this is null and Run
                // exits quietly. The finally block still runs CleanUp, and its ReleaseMutex skips
                // a null handle.
                _mutex = GetSingleInstanceMutex();
                if (!_mutex.HasValue)
                    return;

                // Registered only after the mutex is held, so a second instance never installs
                // this handler.
                AppDomain.CurrentDomain.UnhandledException += OnUnhandledException;

                if (!Directory.Exists(Locations.MobileSettings))
                    Directory.CreateDirectory(Locations.MobileSettings);

                // The key stays disabled for the application's lifetime and is re-enabled by
                // CleanUp.
                EnableRotateHardwareKey(false);

                var splash = new SplashForm();
                splash.Show();
                // Refresh paints the splash at once, because the loading below runs on this thread
                // before any message loop exists.
                splash.Refresh();

                LoadMasterPartsDatabase();
                LoadCustomPartsDatabase();
                VerifyIconPack();

                var projectManager = NinjectKernel.Get<ProjectManager>();
                projectManager.RefreshProjects();

                var catalogManager = NinjectKernel.Get<CatalogManager>();

                var licenseProvider = NinjectKernel.Get<LicenseProvider<AspectLicense>>();
                var license = licenseProvider.GetStoredLicense();

                // A null license is treated as a demo here and as Advanced below, so it gets both
                // the expiry check and the catalog filter. Returning after the expiry prompt still
                // runs CleanUp through finally.
                if (license == null || license.ProductLevel == AspectProductLevel.Demo)
                {
                    // check expiration
                    var provision = licenseProvider.GetStoredLicenseProvision(false);
                    if (provision != null)
                    {
                        if (provision.License.Expiration.HasValue)
                        {
                            var expiration = provision.License.Expiration.Value;
                            var now = DateTime.Now;
                            // Compare is positive only when now is strictly later than the
                            // expiration, so the license still works at the exact expiration
                            // instant.
                            var result = DateTime.Compare(now, expiration);
                            if (result > 0)
                            {
                                MessageBox.Show(@"The Demo license has expired. Contact Velviza Systems to renew the license.", @"Demo Expired");
                                return;
                            }
                        }
                    }
                }

                if (license == null || license.ProductLevel == AspectProductLevel.Advanced)
                {
                    // Advanced and unlicensed installs see only the handheld parts catalog; other
                    // levels get no filter here.
                    catalogManager.CatalogFilter = s => s.Id.Equals(ReservedGuids.HandheldPartsCatalog);
                }
                
                catalogManager.RefreshCatalogs();

                // A missing handheld catalog is created as SQL CE storage and loaded so the
                // default loader can write into its storage. It is then unloaded, and the list is
                // refreshed so the new catalog appears in ExistingCatalogs for the check below.
                if (!catalogManager.HasExistingCatalog(ReservedGuids.HandheldPartsCatalog))
                {
                    var catalog = new CatalogInfo(ReservedGuids.HandheldPartsCatalog) { Name = "Custom Catalog", CreatedBy = "Aspect" };

                    CatalogFactory.CreateCatalog(catalog, StorageEngine.SqlCe);
 
                    catalogManager.LoadPartCatalog(CatalogFactory.GetCatalog(catalog, StorageEngine.SqlCe));
                    
                    var loader = new CustomCatalogDefaultLoader(catalogManager.CurrentCatalog.Storage);
                    loader.LoadData();
                    catalogManager.UnloadCurrentCatalog();
                    catalogManager.RefreshCatalogs();
                }


                // A catalog that exists but is not usable is opened directly, Update is called on
                // its storage, and its version info is written as XML to the locator's version
                // info path; the list is then refreshed. If no catalog info matches the id, only
                // the refresh happens.
                if (!catalogManager.HasUsableCatalog(ReservedGuids.HandheldPartsCatalog))
                {
                    var catInfo = catalogManager.ExistingCatalogs.FirstOrDefault(ci => ci.Id == ReservedGuids.HandheldPartsCatalog);
                    if (catInfo != null)
                    {
                        var locator = new SynchableItemLocatorService<CatalogInfo>();
                        var path = locator.GetItemPath(Locations.ActiveCatalogsDirectory, catInfo);

                        using (var storage = new SqlCeCatalog(path, null))
                        {
                            storage.Open();
                            storage.Update();
                            var versionInfo = storage.GetProjectVersionInfo();

                            string verInfoPath = locator.GetItemVersionInfoPath(Locations.ActiveCatalogsDirectory, catInfo);

                            versionInfo.Serialize(new XmlSerializer<ProjectVersionInfo>(), verInfoPath);

                        }
                    }

                    catalogManager.RefreshCatalogs();
                }
                

                // Attaches logging handlers to the GPS connection; the connection itself is not
                // opened here.
                ConfigureGps();
                
                var form = new MainForm
                           {
                               ViewModel = ViewModelLocator.MainMenu
                           };

                // The splash closes only after the main form is built, just before the message
                // loop starts.
                splash.Close();
                splash.Dispose();
                splash = null;

                ErrorLogger.Info("Application Starting...");
                ErrorLogger.Info(GetMemoryStatus());
                Application.Run(form);
            }
            catch (Exception ex)
            {
                // Startup failures are logged and reported instead of propagating; an
                // out-of-memory failure also logs the memory report.
                WriteFatalLog(ex);

                if (ex is OutOfMemoryException)
                {
                    WriteFatalLog(GetMemoryStatus());
                }
                
                ShowUnhandledErrorPrompt();
            }
            finally
            {
                // Runs on every exit path, including the early returns for a second instance or an
                // expired demo.
                CleanUp();
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Order matters. Services are disposed first, then the flag is set and the hardware key
        /// restored, and the mutex is released in finally so it is freed even if a disposal throws.
        /// If something throws before the flag is set, a later call repeats the work.
        /// </summary>
        private static void CleanUp()
        {
            if (!_cleanedUp)
            {
                try
                {
                    if (_powerNotifier != null)
                        _powerNotifier.Disable();

                    if (NinjectKernel != null)
                    {
                        NinjectKernel.Get<SerialPortGpsConnection>().Dispose();
                        NinjectKernel.Get<ProjectManager>().Dispose();
                        NinjectKernel.Get<CatalogManager>().Dispose();
                        var catMgr = NinjectKernel.Get<CatalogManager>();
                        if (catMgr != null)
                            catMgr.UnloadCurrentCatalog();

                        var projMgr = NinjectKernel.Get<ProjectManager>();
                        if (projMgr != null)
                            projMgr.UnloadCurrentProject();

                    }

                    _cleanedUp = true;
                    EnableRotateHardwareKey(true);
                }
                finally
                {
                    ReleaseMutex(_mutex);
                }
            }
        }

        private static void ConfigureGps()
        {
            _gpsLogger = LogManager.GetLogger("GPS");

            var connection = NinjectKernel.Get<SerialPortGpsConnection>();
            // The timeout is set to 5000, and the six events go to the GPS logger: errors at Error
            // level, NMEA sentences at Debug, and open and close transitions at Info.
            connection.TimeoutInterval = 5000;
            connection.SentenceReceived += WhenNmeaSentenceIsReceived;
            connection.GpsError += WhenGpsErrorOccurs;
            connection.GpsOpening += WhenGpsIsOpening;
            connection.GpsOpened += WhenGpsIsOpened;
            connection.GpsClosing += WhenGpsIsClosing;
            connection.GpsClosed += WhenGpsIsClosed;
        }

        /// <summary>
        /// Creates the named mutex with initial ownership and returns the handle only when the
        /// mutex is new. An existing mutex from another instance gives null. So does a zero handle,
        /// which throws and is then caught and logged.
        /// </summary>
        private static IntPtr? GetSingleInstanceMutex()
        {
            try
            {

                _mutex = NativeMethods.CreateMutex(IntPtr.Zero, true, MutexName);

                if (_mutex == IntPtr.Zero)
                    throw new ApplicationException("Failure creating mutex: " + Marshal.GetLastWin32Error().ToString("X"));

                if (Marshal.GetLastWin32Error() != NativeMethods.NATIVE_ERROR_ALREADY_EXISTS)
                    return _mutex;


            }
            catch (Exception ex)
            {
                ErrorLogger.Error("Unable to obtain single instance mutex.", ex);
            }

            return null;
        }

        private static void LoadCustomPartsDatabase()
        {

        }

        private static void LoadMasterPartsDatabase()
        {
            
        }

        /// <summary>
        /// Handles notifier events. Repeated reports of the same state are dropped, and only a GPS
        /// connection that is already open is closed and reopened.
        /// </summary>
        private static void OnPowerStateChanged(object sender, PowerStateChangedEventArgs e)
        {
            // only process power state if it has changed.
            if (_currentPowerState == e.PowerState)
                return;

            _currentPowerState = e.PowerState;

            if (e.PowerState == PowerState.BackLightOn)
            {
                // For OS 6.5: we need to disable and then enable again.
                // Otherwise, Gps Connection is lost.
                // A potential fix is to upgrade the ESRI.ARCGIS.MOBILE.dll to version 10.1.0.11
                // (replacing with latest 10.1.0.477 did not fix the problem)
                // See:
                // http://forums.arcgis.com/threads/85731-ArcGIS-Mobile-104-Bugfix-for-WiFi-with-Internal-GPS-Ublox-external-GPS-usingBluetooth?highlight=gps
                // As of 3/28/2014, version 10.1.0.11 is not available.
                if (NinjectKernel != null)
                {
                    var gpsConnection = NinjectKernel.Get<SerialPortGpsConnection>();
                    if (gpsConnection != null && gpsConnection.IsOpen)
                    {
                        gpsConnection.Close();
                        gpsConnection.Open();
                        ErrorLogger.Info("Gps connection reenabled.");
                    }
                }
            }
        }

        /// <summary>
        /// Last-chance handler for exceptions not caught elsewhere: it logs the exception, shows
        /// the shutdown prompt and cleans up.
        /// </summary>
        private static void OnUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            try
            {
                // ExceptionObject need not be an Exception; in that case nothing is logged, but
                // the prompt still shows.
                var ex = e.ExceptionObject as Exception;
                if (ex != null)
                {
                    WriteFatalLog(ex);

                    if (ex is OutOfMemoryException)
                    {
                        WriteFatalLog(GetMemoryStatus());
                    }
                }

                ShowUnhandledErrorPrompt();
            }
            finally
            {
                CleanUp();
            }
        }

        private static void ReleaseMutex(IntPtr? mutex)
        {
            try
            {
                if (mutex.HasValue && mutex.Value != IntPtr.Zero)
                    NativeMethods.ReleaseMutex(mutex.Value);
            }
            catch (Exception ex)
            {
                ErrorLogger.Error("Unable to release mutex.", ex);
            }
        }

        /// <summary>
        /// An ObjectDisposedException from showing the box is swallowed so the cleanup that follows
        /// still runs.
        /// </summary>
        private static void ShowUnhandledErrorPrompt()
        {
            try
            {
                MessageBox.Show("An error has occurred. " + Properties.Resources.ProductName + " must shut down.", "Error");
            }
            catch (ObjectDisposedException)
            {
                return;
            }
        }

        /// <summary>
        /// Only warns; startup continues without the icon pack.
        /// </summary>
        private static void VerifyIconPack()
        {
            if (!IconPackExtractor.IconPackExists())
            {
                MessageBox.Show("The icon pack was not found. Please reinstall Velviza Aspect to repair the icon pack.");
            }
        }

        private static void WhenGpsErrorOccurs(object sender, GpsErrorEventArgs e)
        {
            _gpsLogger.Error(e.Exception.Message, e.Exception);
        }

        private static void WhenGpsIsClosed(object sender, EventArgs e)
        {
            _gpsLogger.Info("GPS connection closed.");
        }

        private static void WhenGpsIsClosing(object sender, EventArgs e)
        {
            _gpsLogger.Info("Closing GPS connection.");
        }

        private static void WhenGpsIsOpened(object sender, EventArgs e)
        {
            _gpsLogger.Info("GPS connection open.");
        }

        private static void WhenGpsIsOpening(object sender, EventArgs e)
        {
            _gpsLogger.Info("Opening GPS connection.");
        }

        private static void WhenNmeaSentenceIsReceived(object sender, NmeaSentenceEventArgs e)
        {
            _gpsLogger.Debug(e.Sentence);
        }


        /// <summary>
        /// Configures the logger on demand, because a failure may occur before logging is set up.
        /// If configuration still leaves no logger, the entry is dropped silently.
        /// </summary>
        private static void WriteFatalLog(Exception exception)
        {
            if (ErrorLogger.Logger == null)
                AspectModule.ConfigureLogger();

            if (ErrorLogger.Logger != null)
                ErrorLogger.Fatal(exception.Message, exception);
        }

        /// <summary>
        /// Uses the same on-demand configuration as the exception overload, for plain messages such
        /// as the memory report.
        /// </summary>
        private static void WriteFatalLog(string message)
        {
            if (ErrorLogger.Logger == null)
                AspectModule.ConfigureLogger();

            if (ErrorLogger.Logger != null)
                ErrorLogger.Fatal(message);
        }

        #endregion
    }
}
