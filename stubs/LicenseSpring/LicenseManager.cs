// Stand-in for the LicenseSpring .NET SDK: licence manager, configuration, licence and installation-file
// types as 029 LanviNia calls them. No licence server is reached: every activation is refused and no
// licence is ever held locally, so CurrentLicense stays null.
using System;

namespace LicenseSpring
{
    public enum DeviceIDAlgorithm { Default, AutoId }

    public enum LicenseType { Perpetual, TimeLimited, Subscription, Consumption }

    public class ExtendedOptions
    {
        public string LicenseFilePath { get; set; }
        public bool CollectNetworkInfo { get; set; }
        public DeviceIDAlgorithm DeviceIdAlgorithm { get; set; }
    }

    public class Configuration
    {
        public Configuration(string apiKey, string sharedKey, string productCode, string appName, string appVersion, ExtendedOptions extendedOptions)
        {
            ApiKey = apiKey; SharedKey = sharedKey; ProductCode = productCode;
            AppName = appName; AppVersion = appVersion; ExtendedOptions = extendedOptions ?? new ExtendedOptions();
        }
        public string ApiKey { get; }
        public string SharedKey { get; }
        public string ProductCode { get; }
        public string AppName { get; }
        public string AppVersion { get; }
        public ExtendedOptions ExtendedOptions { get; }
    }

    public interface ILicenseStorage
    {
        void Save(string data);
        string Load();
        void Clear();
    }

    public class LicenseID
    {
        private LicenseID(string key) { Key = key; }
        public string Key { get; }
        public static LicenseID FromKey(string key) => new LicenseID(key);
    }

    public class InstallationFileOptions
    {
        public InstallationFileOptions(string version, string channel) { Version = version; Channel = channel; }
        public string Version { get; }
        public string Channel { get; }
    }

    public class InstallationFile
    {
        public string Version { get; set; }
        public string Url { get; set; }
        public string SourcePath { get; set; }
    }

    public class Customer
    {
        public string Email { get; set; }
    }

    public interface ILicense
    {
        InstallationFile Check(InstallationFileOptions options = null, bool includeExpiredFeatures = false);
        bool Deactivate(bool removeLocalData = false);
        int DaysRemaining();
        bool IsTrial();
        bool IsValid();
        bool IsExpired();
        LicenseType Type();
        string Key();
        long Id();
        Customer Owner();
        int TimesActivated();
        int MaxActivations();
        DateTime? ValidityPeriod();
        DateTime LastCheckDate { get; }
    }

    public class LicenseManager
    {
        private Configuration _config;

        internal LicenseManager() { }

        public Configuration Configuration => _config;

        /// <summary>
        /// The storage argument is ignored in this stub, unlike the SDK, which reads and saves the
        /// local licence through it.
        /// </summary>
        public void Initialize(Configuration config, ILicenseStorage storage)
        {
            _config = config ?? throw new ArgumentNullException(nameof(config));
        }

        /// <summary>No licence is held: activation never succeeds.</summary>
        public ILicense CurrentLicense => null;

        /// <summary>
        /// Every activation throws here without any request being sent, whereas the SDK sends the
        /// key to the licence server and returns the activated licence.
        /// </summary>
        public ILicense ActivateLicense(LicenseID licenseId)
        {
            AssertInitialized();
            throw new LicenseActivationException("The licence server refused the activation of " + licenseId?.Key + ".");
        }

        /// <summary>
        /// Only the initialization check runs in this stub; the SDK deletes the locally stored
        /// licence data.
        /// </summary>
        public void ClearLocalStorage() => AssertInitialized();

        public string[] GetAllVersions(long licenseId)
        {
            AssertInitialized();
            throw new LicenseNotFoundException();
        }

        public InstallationFile GetInstallationFile(long licenseId, InstallationFileOptions options)
        {
            AssertInitialized();
            throw new LicenseNotFoundException();
        }

        private void AssertInitialized()
        {
            if (_config == null) throw new InvalidOperationException("LicenseManager is not initialized.");
        }
    }

    public class LicenseManagerFactory
    {
        public LicenseManager CreateLicenseManager() => new LicenseManager();
    }
}

namespace LicenseSpring.API
{
    /// <summary>Namespace of the SDK's web API client; nothing of it is called.</summary>
    internal static class ApiNamespace { }
}
