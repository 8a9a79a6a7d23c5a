/*
 * Wires the application's services into a Ninject kernel and sets up log4net. Load registers the
 * shared singletons, the per-request services and the license provider, then calls
 * ConfigureLogger. Building a kernel with this module therefore also configures logging.
 */
using System.IO;
using ESRI.ArcGIS.Mobile.Gps;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Web;
using SELVEREN.MvvmLight.CF.Extra;
using log4net.Config;
using Ninject;
using Ninject.Activation;
using Ninject.Modules;

namespace SELVEREN.Aspect.Mobile
{
    class AspectModule : NinjectModule
    {
        private const string MobileToken = "YOUR_PRODUCT_TOKEN";
        private const string MobileSalt = "YOUR_REGISTRATION_SALT";
        
        public static void ConfigureLogger()
        {
            // The log folder must exist before the config file is read or written there.
            if (!Directory.Exists(Locations.MobileErrorLog))
                Directory.CreateDirectory(Locations.MobileErrorLog);

            var configFile = Path.Combine(Locations.MobileErrorLog, "log-config.xml");
            bool createLogConfig = false;

            if (!File.Exists(configFile))
                createLogConfig = true;
            else
            {
                var text = Common.Storage.FileEx.Default.ReadAllText(configFile);

                // A config that is empty or lacks the text GPS is treated as stale and is
                // overwritten with the release config resource.
                if (string.IsNullOrEmpty(text) || !text.Contains("GPS"))
                {
                    createLogConfig = true;
                }
            }

            if (createLogConfig)
            {
                using (var logWriter = File.CreateText(configFile))
                {
                    logWriter.Write(Properties.Resources.ReleaseLogConfig);
                }
            }

            // Configure reads whichever file is now on disk, so a config that was kept is used as
            // it stands.
            XmlConfigurator.Configure(new FileInfo(configFile));
            ErrorLogger.Logger = new Log4NetLogger("Aspect");
        }

        public override void Load()
        {
            Bind<Preferences>().ToSelf().InSingletonScope();
            Bind<SerialPortGpsConnection>().ToSelf().InSingletonScope();
            Bind<GpsConnectionSettings>().ToSelf().InSingletonScope();
            Bind<GeometryCollectionSettings>().ToSelf().InSingletonScope();

            Bind<ProjectManager>().ToSelf().InSingletonScope();
            Bind<CatalogManager>().ToSelf().InSingletonScope();
            Bind<IconPackReader>().ToMethod(c => new IconPackReader(Locations.IconPackZipFile)).InSingletonScope();

            // Every request returns the same shared prompter, even though no singleton scope is
            // set here.
            Bind<IUserPrompter>().ToMethod(c => MessageBoxPrompter.Default);
            
            Bind<IHttpServer>().To<HttpServer>();
            Bind<ILicenseCloud>().To<LicenseServer>();
            Bind<IRegistrationProvider>().ToMethod(c => new UniqueIdRegistrationProvider(MobileToken, MobileSalt));
            // Each request builds a new provider and resolves the cloud and registration services
            // from the kernel at that moment.
            Bind<LicenseProvider<AspectLicense>>().ToMethod(c => new LocalLicenseProvider<AspectLicense>
                (Locations.ActivationFile, c.Kernel.Get<ILicenseCloud>(), c.Kernel.Get<IRegistrationProvider>()));

            ConfigureLogger();
        }
    }
}
