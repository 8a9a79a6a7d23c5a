/*
 * Registers the desktop application's services with the Ninject kernel and sets up error logging
 * and user preferences. Load binds storage enumerators, managers, mobile-device helpers, the HTTP
 * server and two named license providers, then calls ConfigureLogging. The lambda bindings read
 * files, locations and the shared ErrorLogger.Logger only when a service is first resolved, not
 * when Load runs. Preferences come from GetPreferences, which falls back to defaults and rewrites
 * the file when none exists or it cannot be read.
 */
using System;
using System.IO;
using SELVEREN.Aspect.Desktop.Licensing;
using SELVEREN.Aspect.Desktop.Properties;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Web;
using SELVEREN.MobileBridge;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;
using Ninject;
using Ninject.Modules;
using DataAccessLayer = SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.MobileBridge.Licensing;

namespace SELVEREN.Aspect.Desktop
{
    internal class AspectModule : NinjectModule
    {
		#region Constants

	    private const string MobileSalt = "MOBILE_SALT_PLACEHOLDER";
		/// <summary>
		/// The mobile token and salt go to WindowsMobileRegistrationProvider in the "WindowsMobile"
		/// license binding; DesktopToken goes to DesktopRegistrationProvider in the "Volume"
		/// binding.
		/// </summary>
		private const string MobileToken = "IMM0";

		private const string DesktopSalt = "DESKTOP_SALT_PLACEHOLDER";
	    private const string DesktopToken = "IMD0";

		#endregion Constants

		#region Methods

        public static void ConfigureLogging()
        {
            // An existing logger means logging is already set up, so calling this again, from Load
            // or elsewhere, does not reconfigure log4net.
            if (ErrorLogger.Logger != null)
            {
                return;
            }

            if (!Directory.Exists(Locations.DesktopErrorLog))
            {
                Directory.CreateDirectory(Locations.DesktopErrorLog);
            }

            var logConfigFileName = Path.Combine(Locations.DesktopErrorLog, "log-config.xml");

            // The default config from resources is written only when no file exists, so an edited
            // config on disk is kept and used.
            if (!File.Exists(logConfigFileName))
            {
                using (var writer = File.CreateText(logConfigFileName))
                {
                    writer.Write(Resources.ReleaseLogConfig);
                }
            }

            log4net.Config.XmlConfigurator.Configure(new FileInfo(logConfigFileName));

            ErrorLogger.Logger = new Log4NetLogger("Aspect");
        }

        #endregion Methods

        #region NinjectModule Methods
        
        public override void Load()
        {

            Bind<IconPackReader>().ToMethod(c => new IconPackReader(Locations.IconPackZipFile)).InSingletonScope();



			// The lambda reads ErrorLogger.Logger on each resolution, and Load runs
			// ConfigureLogging before the kernel resolves anything, so consumers get the
			// configured logger.
			Bind<ILogger>().ToMethod(c => ErrorLogger.Logger);


			Bind<ProjectManager>().ToSelf().InSingletonScope();
			Bind<ISynchableItemEnumerator<ProjectInfo>>().To<SqlCeProjectEnumerator>();
			

			#region CatalogManager
			Bind<ISynchableItemEnumerator<SELVEREN.Aspect.Features.Catalog.CatalogInfo>>().To<DataAccessLayer.SqlCeCatalogEnumerator>();
			Bind<SELVEREN.Aspect.Features.Catalog.CatalogManager>().ToSelf().InSingletonScope();
			#endregion CatalogManager



			// No scope is given, so every resolution of Preferences runs GetPreferences again and
			// reads the file anew.
			Bind<Preferences>().ToMethod(c => GetPreferences());

			Bind<IMobileDevice>().To<WindowsMobileDevice>();
			Bind<IWindowsMobileDevice>().To<WindowsMobileDevice>();

			Bind<PrerequisiteManager>().ToMethod(c => new PrerequisiteManager(c.Kernel.Get<IWindowsMobileDevice>(), Locations.Prerequisites));
			Bind<DeployableApplicationFinder>().ToMethod(c => new DeployableApplicationFinder(Locations.DeployableApps));
			Bind<InstalledApplicationFinder>().ToMethod(c => new InstalledApplicationFinder(c.Kernel.Get<IWindowsMobileDevice>()));
			Bind<JSRapi>().ToMethod(c => new JSRapi(c.Kernel.Get<IWindowsMobileDevice>(), FileSystem.Default, Locations.JSRapiCab, c.Kernel.Get<ILogger>()));

		    // The two LicenseProvider bindings share one service type and differ only by name, so
		    // callers must ask for "Volume" or "WindowsMobile".
		    Bind<LicenseProvider<AspectLicense>>().ToMethod(c => new LocalLicenseProvider<AspectLicense>(Locations.ActivationFile, c.Kernel.Get<ILicenseCloud>(), new DesktopRegistrationProvider(DesktopToken, string.Empty))).Named("Volume");
            
            Bind<LicenseProvider<AspectLicense>>().ToMethod(c =>
               {
                   // The device and JSRapi resolved here go to both the registration provider and
                   // the license provider of this instance. JSRapi resolves its own
                   // IWindowsMobileDevice, which under the default transient scope is a separate
                   // instance.
                   var windowsMobileDevice = c.Kernel.Get<IWindowsMobileDevice>();
                   var rapi = c.Kernel.Get<JSRapi>();
                   return new WindowsMobileLicenseProvider<AspectLicense>(c.Kernel.Get<ILicenseCloud>(), new WindowsMobileRegistrationProvider(MobileToken, MobileSalt, windowsMobileDevice, rapi), Locations.MobileActivationFile, windowsMobileDevice, rapi);
               }).Named("WindowsMobile");


			Bind<IHttpServer>().To<HttpServer>();
			// The license providers above resolve ILicenseCloud lazily, so this binding can come
			// after them.
			Bind<ILicenseCloud>().To<LicenseServer>();


			ConfigureLogging();
		}

        #endregion NinjectModule Methods

        #region Methods

        private Preferences GetPreferences()
        {
            Preferences pp;

            var ppp = new XmlSerializer<Preferences>();

            // With no file yet, the directory is created if needed and the defaults are saved, so
            // later reads find a file.
            if (!File.Exists(Locations.PreferencesPath))
            {
                if (!Directory.Exists(Path.GetDirectoryName(Locations.PreferencesPath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(Locations.PreferencesPath));
                }

                pp = Preferences.Default;

                pp.Serialize(ppp, Locations.PreferencesPath);
            }
            else
            {
                try
                {
                    // Sanitize runs on the file before deserializing. Any exception from either
                    // step drops to the catch, which logs it and replaces the file with defaults.
                    Preferences.Sanitize(Locations.PreferencesPath);

                    pp = ppp.Deserialize(Locations.PreferencesPath);
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(ex.Message, ex);

                    pp = Preferences.Default;

                    pp.Serialize(ppp, Locations.PreferencesPath);
                }
            }

            return pp;
        }

        #endregion Methods

    }}
