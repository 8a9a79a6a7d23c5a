/*
 * Runs the mobile bridge against a simulated handheld. RemoteDeviceManager connects a desktop
 * folder as the device, and WindowsMobileDevice exposes that device's files, registry, transport
 * and processes. Helpers write desktop-side files, read the processes the device recorded, fake an
 * installed helper library, and build a JSRapi from a deployment descriptor. Tests cover device
 * events, file copies, registry and security settings, prerequisite detection, cab installation,
 * version comparison, device-bound registration and licenses, and failures after disconnection.
 * Each test gets its own temporary root from the constructor, and Dispose disconnects, disposes
 * every tracked instance and deletes that root.
 */
using System;
using System.Collections.Generic;
using System.Devices;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using Microsoft.Win32;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;
using SELVEREN.MobileBridge.Licensing;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;
using Xunit;

namespace SELVEREN.MobileBridge.Tests
{
    /// <summary>
    /// Minimal concrete License used as the license type in the provider test. It supplies no XML
    /// namespaces.
    /// </summary>
    public class TestLicense : License
    {
        public override XmlSerializerNamespaces GetXmlNamespaces()
        {
            return null;
        }
    }

    /// <summary>
    /// Each test plugs a fresh simulated handheld (a folder) into this computer and unplugs it at
    /// the end; WindowsMobileDevice shares its connection between instances, so the tests run one
    /// after another.
    /// </summary>
    public class MobileBridgeTests : IDisposable
    {
        /// <summary>
        /// Device folder where InstalledApplicationFinder picks up one XML record per installed
        /// application.
        /// </summary>
        private const string InstalledAppsPath = @"\Application Data\Velviza Systems\Installed Apps";
        /// <summary>
        /// A GUID-named temp folder per test instance holds both the desktop files and the device
        /// folder, so Dispose removes everything at once.
        /// </summary>
        private readonly string _root;
        /// <summary>
        /// The simulated device's storage. Its folder name, Handheld1, is what device.Name reports.
        /// </summary>
        private readonly string _deviceFolder;
        /// <summary>
        /// Every instance a test creates is kept here so Dispose can release it.
        /// </summary>
        private readonly List<WindowsMobileDevice> _devices = new List<WindowsMobileDevice>();

        public MobileBridgeTests()
        {
            _root = Path.Combine(Path.GetTempPath(), "mobilebridge-" + Guid.NewGuid().ToString("N"));
            _deviceFolder = Path.Combine(_root, "Handheld1");
            Directory.CreateDirectory(_deviceFolder);
        }

        /// <summary>
        /// The device is disconnected first, then the instances are disposed, then the root is
        /// deleted with all its contents.
        /// </summary>
        public void Dispose()
        {
            RemoteDeviceManager.DisconnectSimulatedDevice();
            foreach (var device in _devices)
                device.Dispose();
            Directory.Delete(_root, true);
        }

        /// <summary>
        /// Connects the folder before creating the instance and fails the test at once if the
        /// device is not seen. Calling it twice yields two instances over the same connection.
        /// </summary>
        private WindowsMobileDevice ConnectedDevice()
        {
            RemoteDeviceManager.ConnectSimulatedDevice(_deviceFolder);
            var device = new WindowsMobileDevice();
            _devices.Add(device);
            Assert.True(device.DeviceAvailable);
            return device;
        }

        /// <summary>
        /// The name is relative to _root and may include folders; only the parent folder is
        /// created. Without contents no file is written, so Desktop("Prerequisites") or
        /// Desktop("back.tpk") returns a path that does not exist yet.
        /// </summary>
        private string Desktop(string name, string contents = null)
        {
            string path = Path.Combine(_root, name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            if (contents != null)
                File.WriteAllText(path, contents);
            return path;
        }

        /// <summary>
        /// The simulated device logs each started process as one line, with the program path and
        /// arguments separated by a tab. A missing log means nothing was started.
        /// </summary>
        private string[] RecordedProcesses()
        {
            string log = Path.Combine(_deviceFolder, "processes.log");
            return File.Exists(log) ? File.ReadAllLines(log) : new string[0];
        }

        /// <summary>What the helper package leaves on the handheld once wceload has run it.</summary>
        private void HelperInstalledOnDevice(WindowsMobileDevice device, string version)
        {
            using (var key = device.Registry.LocalMachine.CreateSubKey(@"Software\SytaDor\RemoteAPI"))
            {
                key.SetValue("InstallDir", @"\Windows");
                key.SetValue("Version", version);
            }
            device.FileSystem.Directory.CreateDirectory(@"\Windows");
            device.FileSystem.File.Create(@"\Windows\JSRapi.dll").Dispose();
            // Marks the DLL as a System file on the simulated device, with one tab-separated path
            // and attribute per line. Each call rewrites the whole file.
            File.WriteAllText(Path.Combine(_deviceFolder, "attributes.txt"), "\\Windows\\JSRapi.dll\tSystem\n");
        }

        private JSRapi NewJSRapi(WindowsMobileDevice device)
        {
            // The descriptor's cab has no folder of its own (null), and the cab file is written
            // beside the XML in Deploy/JSRapi.
            string xml = Desktop(@"Deploy/JSRapi/JSRapi.xml");
            DeployableApplication.Serialize(new DeployableApplication
            {
                Name = "JSRapi",
                Version = "1.0.0.0",
                Cab = new SmartDeviceCab(null, "Device helper", "JSRapi.cab", true)
            }, xml);
            Desktop(@"Deploy/JSRapi/JSRapi.cab", "helper cab");
            return new JSRapi(device, FileSystem.Default, xml, new Log4NetLogger(typeof(MobileBridgeTests)));
        }

        [Fact]
        public void Device_AppearsAndDisappearsWithEvents()
        {
            // Created while nothing is connected, so the instance starts unavailable and has to
            // notice the later connect and disconnect.
            var device = new WindowsMobileDevice();
            _devices.Add(device);
            var events = new List<bool>();
            device.DeviceAvailabilityChanged += (sender, e) => events.Add(e.MobileDeviceAvailable);
            Assert.False(device.DeviceAvailable);

            RemoteDeviceManager.ConnectSimulatedDevice(_deviceFolder);
            Assert.True(device.DeviceAvailable);
            Assert.Equal("Handheld1", device.Name);

            RemoteDeviceManager.DisconnectSimulatedDevice();
            Assert.False(device.DeviceAvailable);
            // Exactly one event per change: true on connect, false on disconnect.
            Assert.Equal(new[] { true, false }, events);
            // The file system is refused outright once the device is gone.
            Assert.Throws<InvalidOperationException>(() => device.FileSystem);
        }

        [Fact]
        public void Transport_CopiesToAndFromDeviceWithProgress()
        {
            var device = ConnectedDevice();
            // A 200 KiB file, so the copy reports progress more than once before ending at 100.
            string local = Desktop("map.tpk", new string('x', 200 * 1024));
            device.FileSystem.Directory.CreateDirectory(@"\My Documents\Maps\Cache", true);

            var progress = new List<float>();
            device.Transport.CopyFileToMobileDevice(local, @"\My Documents\Maps\Cache\map.tpk", progress.Add);
            Assert.Equal(100f, progress.Last());
            Assert.True(progress.Count > 1);
            // The recursive search from Maps finds the file one level down in Cache and nothing
            // else.
            Assert.Equal(new[] { @"\My Documents\Maps\Cache\map.tpk" }, device.FileSystem.Directory.GetFiles(@"\My Documents\Maps", "*", true));

            // Without overwrite an existing file stays and the copy fails.
            Assert.Throws<MobileDeviceIOException>(() => device.Transport.CopyFileToMobileDevice(local, @"\My Documents\Maps\Cache\map.tpk"));

            string back = Desktop("back.tpk");
            // The copy back has to give the desktop the same text that went out.
            device.Transport.CopyFileFromMobileDevice(@"\My Documents\Maps\Cache\map.tpk", back, true);
            Assert.Equal(File.ReadAllText(local), File.ReadAllText(back));
        }

        [Fact]
        public void Registry_WrittenValuesReadBackAndSetSecurityConfiguration()
        {
            var device = ConnectedDevice();
            // A device with no policies installs unsigned packages only after asking.
            var open = device.SecurityConfiguration;
            Assert.False(open.CanInstallUnsignedCabs);
            Assert.True(open.ShowUnsignedPrompt);

            using (var key = device.Registry.LocalMachine.CreateSubKey(@"Security\Policies\Policies"))
            {
                key.SetValue("00001005", 1);
                key.SetValue("0000101A", 1);
                key.SetValue("00001001", 2, RegistryValueKind.DWord);
            }
            // The leading backslash is accepted and opens the key just written. Value names come
            // back in the order they were set, and the explicit DWord kind is kept.
            using (var key = device.Registry.LocalMachine.OpenSubKey(@"\Security\Policies\Policies"))
            {
                Assert.Equal(RegistryValueKind.DWord, key.GetValueKind("00001001"));
                Assert.Equal(new[] { "00001005", "0000101A", "00001001" }, key.GetValueNames());
            }
            // Read again after the writes, the configuration reflects the new policy values.
            var configured = device.SecurityConfiguration;
            Assert.True(configured.CanInstallUnsignedCabs);
            Assert.False(configured.ShowUnsignedPrompt);
            Assert.Equal(RapiSecurityPolicy.Restricted, configured.RapiSecurityPolicy);
        }

        [Fact]
        public void Prerequisites_ListedFromPackageFolderForWhatTheDeviceLacks()
        {
            var device = ConnectedDevice();
            string prerequisites = Desktop("Prerequisites");
            var app = new DeployableApplication { Name = "Aspect", RequiresNetCf = true, RequiresSqlCe = true, RequiresArcGisRuntime = true };
            // The prerequisites folder is only a path here. The list comes from the app's
            // requirements and the device registry without that folder existing.
            var manager = new PrerequisiteManager(device, prerequisites);

            var all = manager.GetPrerequisitesList(app);
            // The SQL Compact requirement yields two entries, sqlce and sqlcerepl, so three
            // requirements give these four names in this order.
            Assert.Equal(new[] { "netcf", "sqlce", "sqlcerepl", "arcgisruntime" }, all.Select(c => c.PrerequisiteName));
            // Each cab path is the prerequisites folder, a per-product subfolder and a fixed file
            // name. Index 2 is sqlcerepl.
            Assert.Equal(Path.Combine(prerequisites, "SqlCe", "sqlce.repl.ppc.wce5.armv4i.cab"), all[2].FullCabPath);

            // The framework is recognised from a value named after its version, SQL Compact from
            // Version plus ServicePackLevel, and the third requirement from an InstallDir value.
            using (var key = device.Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\.NETCompactFramework"))
                key.SetValue("3.5.7283.0", 1);
            using (var key = device.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server Compact Edition\v3.5"))
            {
                key.SetValue("Version", "3.5.8080.0");
                key.SetValue("ServicePackLevel", 1);
            }
            using (var key = device.Registry.LocalMachine.CreateSubKey(@"Software\ESRI\Mobile10.1.1"))
                key.SetValue("InstallDir", @"\Program Files\ArcGIS Mobile");

            // SQL Compact below service pack 2 still needs its package; the others are present.
            Assert.Equal(new[] { "sqlce", "sqlcerepl" }, manager.GetPrerequisitesList(app).Select(c => c.PrerequisiteName));
        }

        [Fact]
        public void Install_HelperAndApplicationRecordedOnDevice()
        {
            var device = ConnectedDevice();
            var jsRapi = NewJSRapi(device);

            // The helper's installer is started on the device but never runs there, so the helper
            // stays unavailable.
            Assert.False(jsRapi.Install());
            // The helper cab is copied to \Temp\JSCabs on the device, and wceload is started on it
            // with /silent.
            Assert.True(device.FileSystem.File.Exists(@"\Temp\JSCabs\JSRapi.cab"));
            Assert.Equal(new[] { "\\Windows\\wceload.exe\t/silent  \"\\Temp\\JSCabs\\JSRapi.cab\"" }, RecordedProcesses());

            HelperInstalledOnDevice(device, "0.9.0.0");
            Assert.False(jsRapi.IsAvailable());
            HelperInstalledOnDevice(device, "1.0.0.0");
            // With the matching version present, Install succeeds without starting wceload again,
            // so the log still holds one entry.
            Assert.True(jsRapi.Install());
            Assert.Single(RecordedProcesses());

            Desktop("Deploy/Aspect/Aspect.cab", "app cab");
            Desktop("Prerequisites/SqlCe/sqlce.ppc.wce5.armv4i.cab", "sqlce cab");
            // The prerequisite cab is built with true as its last argument and the application cab
            // with false.
            var app = new DeployableApplication
            {
                Name = "Aspect",
                Cab = new SmartDeviceCab(Path.Combine(_root, "Deploy", "Aspect"), "Aspect", "Aspect.cab", false),
                Prerequisites = new List<SmartDeviceCab> { new SmartDeviceCab(Path.Combine(_root, "Prerequisites", "SqlCe"), "SQL Compact", "sqlce.ppc.wce5.armv4i.cab", true) }
            };
            var started = new List<InstallationStartedEventArgs>();
            jsRapi.InstallCabStarted += (sender, e) => started.Add(e);
            // The prerequisite is installed before the application, and each cab raises
            // InstallCabStarted as it begins.
            jsRapi.InstallApplication(app);

            Assert.Equal(new[] { "SQL Compact", "Aspect" }, started.Select(e => e.DisplayName));
            // The unsigned application cab is installed with the device's prompt.
            Assert.True(started[1].PromptUser);
            Assert.All(new[] { app.Cab, app.Prerequisites[0] }, cab => Assert.Equal(SmartCabInstallState.Successful, cab.CabInstallState));
            Assert.True(device.FileSystem.File.Exists(@"\Temp\JSCabs\Aspect.cab"));
            // Process entries 1 and 2 follow the helper's entry 0: the prerequisite is started
            // with /silent, the application without it.
            Assert.EndsWith("\t/silent \"" + Path.Combine(@"\Temp\JSCabs", "sqlce.ppc.wce5.armv4i.cab") + "\"", RecordedProcesses()[1]);
            Assert.EndsWith("\t\"" + Path.Combine(@"\Temp\JSCabs", "Aspect.cab") + "\"", RecordedProcesses()[2]);
        }

        [Fact]
        public void Install_WaitsForTheHelperInstallerStartedOnTheDevice()
        {
            var device = ConnectedDevice();
            var jsRapi = NewJSRapi(device);
            HelperInstalledOnDevice(device, "0.9.0.0");
            // Run on a pool thread because Install keeps waiting until the device reports the new
            // helper version.
            var install = System.Threading.Tasks.Task.Run(() => jsRapi.Install());

            // Once wceload has been started, the installer finishes and records the new version.
            var deadline = DateTime.Now.AddSeconds(20);
            // Allows up to 20 seconds for the process log to appear, the sign that wceload was
            // started. The loop also ends at the deadline, and the version is then written anyway.
            while (!File.Exists(Path.Combine(_deviceFolder, "processes.log")) && DateTime.Now < deadline)
                System.Threading.Thread.Sleep(50);
            using (var key = device.Registry.LocalMachine.CreateSubKey(@"Software\SytaDor\RemoteAPI"))
                key.SetValue("Version", "1.0.0.0");

            Assert.True(install.Result);
        }

        [Fact]
        public void Device_DetachedAndDisposedInstanceLeavesTheOthersConnected()
        {
            var first = ConnectedDevice();
            var second = ConnectedDevice();
            // Detaching before disposing ends this instance without tearing down the shared
            // connection the second one still uses.
            first.Detach();
            first.Dispose();
            Assert.True(second.DeviceAvailable);
            Assert.Equal("Handheld1", second.Name);
        }

        [Fact]
        public void Prerequisites_FrameworkFoundAfterAnOlderVersion()
        {
            var device = ConnectedDevice();
            // Both versions are present with the older first. The newer one satisfies the
            // requirement, so nothing is listed.
            using (var key = device.Registry.LocalMachine.CreateSubKey(@"Software\Microsoft\.NETCompactFramework"))
            {
                key.SetValue("2.0.7045.0", 1);
                key.SetValue("3.5.7283.0", 1);
            }
            var app = new DeployableApplication { Name = "Aspect", RequiresNetCf = true };
            Assert.Empty(new PrerequisiteManager(device, Desktop("Prerequisites")).GetPrerequisitesList(app));
        }

        [Fact]
        public void Applications_DeployableVersionComparedWithInstalledOne()
        {
            var device = ConnectedDevice();
            string deploy = Path.Combine(_root, "Deploy");
            DeployableApplication.Serialize(new DeployableApplication
            {
                Name = "Aspect",
                Version = "2.1.0.0",
                DisplayVersion = "2.1",
                Cab = new SmartDeviceCab(null, "Aspect", "Aspect.cab", true)
            }, Desktop("Deploy/Aspect/Aspect.xml"));
            // An XML in the deploy tree that is not a descriptor is skipped, so exactly one
            // application is found.
            Desktop("Deploy/JSRapi/JSRapi.xml", "<not an application/>");
            var finder = new DeployableApplicationFinder(deploy);
            finder.FindDeployableApplications();
            var deployable = finder.DeployableApplications.Single();
            // The descriptor's cab had no folder, so the finder fills in the folder where the XML
            // was found.
            Assert.Equal(Path.Combine(deploy, "Aspect"), deployable.Cab.DirectoryPath);

            var installedFinder = new InstalledApplicationFinder(device);
            installedFinder.FindInstalledApplications();
            // Before any record is on the device, the application reads as not installed.
            Assert.False(new HandheldInstallState(installedFinder.InstalledApplications).IsAppInstalled("Aspect"));

            string record = Desktop("Aspect.xml");
            new InstalledApplication("Aspect", "2.0.3.0") { DisplayVersion = "2.0" }.Serialize(new XmlSerializer<InstalledApplication>(), record);
            device.FileSystem.Directory.CreateDirectory(InstalledAppsPath, true);
            device.Transport.CopyFileToMobileDevice(record, InstalledAppsPath + @"\Aspect.xml");
            device.FileSystem.File.Create(InstalledAppsPath + @"\Broken.xml").Dispose();

            installedFinder.FindInstalledApplications();
            var state = new HandheldInstallState(installedFinder.InstalledApplications);
            Assert.Equal("2.0", state.GetAppDisplayVersion("Aspect"));
            Assert.True(state.IsInstalledAppOlder("Aspect", deployable.Version));
            Assert.False(state.IsInstalledAppOlder("Aspect", "2.0.3.0"));
        }

        [Fact]
        public void License_StoredOnDeviceAndBoundToDeviceId()
        {
            var device = ConnectedDevice();
            var jsRapi = NewJSRapi(device);
            var registration = new WindowsMobileRegistrationProvider("TOKEN", "salt-of-app", device, jsRapi);
            // Without the helper the registration number carries no device binding.
            Assert.Equal("TOKEN", registration.GetRegistrationNumber());
            HelperInstalledOnDevice(device, "1.0.0.0");
            // With the helper present, twelve upper-case hex digits follow the token. They stay
            // the same across calls and change with the salt.
            string number = registration.GetRegistrationNumber();
            Assert.Matches("^TOKEN[0-9A-F]{12}$", number);
            Assert.Equal(number, registration.GetRegistrationNumber());
            Assert.NotEqual(number, new WindowsMobileRegistrationProvider("TOKEN", "other-salt", device, jsRapi).GetRegistrationNumber());

            // The refusing cloud makes any server call throw, so storing and loading below have to
            // work from the device alone.
            var provider = new WindowsMobileLicenseProvider<TestLicense>(new RefusingLicenseCloud(), registration, @"\Application Data\Aspect\aspect.act", device, jsRapi);
            Assert.Null(provider.GetStoredLicense());
            provider.SaveLicense(new TestLicense { SerialNumber = "A-1", Expiration = new DateTime(2050, 1, 1) });
            // The device path maps onto the Files subfolder of the device folder, one desktop
            // folder per path part.
            Assert.True(File.Exists(Path.Combine(_deviceFolder, "Files", "Application Data", "Aspect", "aspect.act")));
            var stored = provider.GetStoredLicense();
            Assert.Equal("A-1", stored.SerialNumber);
            Assert.Equal(new DateTime(2050, 1, 1), stored.Expiration);

            RemoteDeviceManager.DisconnectSimulatedDevice();
            // With the device gone, reading the stored license yields null instead of an
            // exception.
            Assert.Null(provider.GetStoredLicense());
        }

        [Fact]
        public void DisconnectedDevice_OperationsFailWithBridgeExceptions()
        {
            var device = ConnectedDevice();
            // Transport and FileSystem are fetched while connected, so the failures below come
            // from using them after the disconnect.
            var transport = device.Transport;
            var files = device.FileSystem;
            string local = Desktop("a.txt", "a");
            RemoteDeviceManager.DisconnectSimulatedDevice();

            // The bridge wraps the underlying RapiException in its own MobileDeviceIOException.
            var copy = Assert.Throws<MobileDeviceIOException>(() => transport.CopyFileToMobileDevice(local, @"\a.txt"));
            Assert.IsType<RapiException>(copy.InnerException);
            Assert.Throws<MobileDeviceIOException>(() => files.File.Exists(@"\a.txt"));
            // Starting a process fails with the more general MobileDeviceException.
            Assert.Throws<MobileDeviceException>(() => device.StartProcess(@"\Windows\calc.exe", string.Empty));
        }

        [Fact]
        public void DeviceCenter_DetectedFromThisMachinesRegistry()
        {
            // Mono keeps the machine registry in files; this test gives it its own folder.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(_root, "registry"));
            // The version is stored as three separate values and read back as Version(6, 1, 6965).
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Microsoft\Windows CE Services"))
            {
                key.SetValue("MajorVersion", 6);
                key.SetValue("MinorVersion", 1);
                key.SetValue("BuildNumber", 6965);
            }
            Assert.True(WindowsMobileDeviceCenter.IsInstalled);
            Assert.Equal(new Version(6, 1, 6965), WindowsMobileDeviceCenter.InstalledVersion);
        }

        /// <summary>
        /// Both calls throw, so any test path that tries to reach a licence server fails.
        /// </summary>
        private class RefusingLicenseCloud : ILicenseCloud
        {
            public LicenseResponse ActivateLicense(License license, string registrationNumber, Version version)
            {
                throw new NotSupportedException("No licence server is reached.");
            }

            public LicenseResponse GetLicenseInfoFromServer(string serialNumber, string registrationNumber)
            {
                throw new NotSupportedException("No licence server is reached.");
            }
        }
    }
}
