/*
 * LicenseProvision is the immutable result of a license check: the license, its state, the
 * device's registration number and, when the server was asked, its response. LicenseProvider<T>
 * joins the license cloud, the registration provider and storage that subclasses supply through
 * GetStoredLicense and SaveLicense. It activates by serial number through the cloud or offline by
 * unlock code, works out license state from the cloud or from the stored license, and asks the
 * update server for newer versions. Many of these paths save the license as a side effect.
 */
using System;
using System.Text;
using System.Xml;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Updates;
using SELVEREN.Common.Web;

namespace SELVEREN.Common.Licensing
{
    /// <summary>
    /// License is null for the NotLicensed and InvalidSerialNumber results built from a cloud
    /// lookup, so callers must check it before use.
    /// </summary>
    public class LicenseProvision<T> where T : License, new()
    {
        public LicenseProvision(T license, LicenseState licenseState, string registrationNumber)
            : this(license, licenseState, registrationNumber, null)
        {
        }

        public LicenseProvision(T license, LicenseState licenseState, string registrationNumber, LicenseResponse serverResponse)
        {
            License = license;
            LicenseState = licenseState;
            ServerResponse = serverResponse;
            RegistrationNumber = registrationNumber;
        }

        public T License { get; private set; }

        public LicenseState LicenseState { get; private set; }

        public LicenseResponse ServerResponse { get; private set; }

        public string RegistrationNumber { get; private set; }
    }

    public abstract class LicenseProvider<T> where T : License, new()
    {
        private readonly ILicenseCloud _licenseCloud;
        protected readonly IRegistrationProvider _registrationProvider;

        protected LicenseProvider(ILicenseCloud licenseCloud, IRegistrationProvider registrationProvider)
        {
            if (licenseCloud == null)
            {
                throw new ArgumentNullException("licenseCloud");
            }

            _licenseCloud = licenseCloud;
            _registrationProvider = registrationProvider;
            Serializer = new XmlSerializer<T>();
        }

        protected XmlSerializer<T> Serializer { get; private set; }

        public ActivationResult ActivateLicense(T license, Version version)
        {
            if (license == null)
            {
                throw new ArgumentNullException("license");
            }

            // Sends the license, the device's registration number and the running version to the
            // cloud.
            var response = _licenseCloud.ActivateLicense(license, _registrationProvider.GetRegistrationNumber(), version);

            // Both invalid-serial statuses map to InvalidSerialNumber. Any other status other than
            // Success returns Error without changing or saving the license.
            if (response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberInvalid || response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberNotValid)
            {
                return ActivationResult.InvalidSerialNumber;
            }

            if (response.RequestResult.Status != LicenseCloudRequestStatus.Success)
            {
                return ActivationResult.Error;
            }

            // Set and overwrite license props.
            license.UpdateFromLicenseResponse(response);
            // The license is saved before the result is chosen, so a MultipleActivations outcome
            // still keeps the updated license.
            SaveLicense(license);

            // An ActivationCount of 0 (when the response has no unitCount) or 1 counts as Success.
            // A count of 2 or more reports MultipleActivations.
            return response.ActivationCount <= 1
                ? ActivationResult.Success
                : ActivationResult.MultipleActivations;
        }

        /// <summary>
        /// Offline activation: checks the unlock code against this device's registration number
        /// instead of contacting the cloud.
        /// </summary>
        public ActivationResult ActivateLicense(T license, string unlockCode, DateTime? expirationDate)
        {
            if (license == null)
            {
                throw new ArgumentNullException("license");
            }

            if (string.IsNullOrEmpty(unlockCode))
            {
                // An empty string is rejected with ArgumentNullException too.
                throw new ArgumentNullException("unlockCode");
            }

            // A rejected code returns before the license is touched, so nothing is saved.
            if (!_registrationProvider.IsUnlockCodeValid(_registrationProvider.GetRegistrationNumber(), unlockCode))
            {
                return ActivationResult.InvalidUnlockCode;
            }

            license.UnlockCode = unlockCode;
            license.Expiration = expirationDate;
            SaveLicense(license);

            // The license is saved even when expirationDate has already passed; the result is then
            // Expired. A null date never expires.
            return PastExpiry(expirationDate)
                ? ActivationResult.Expired
                : ActivationResult.Success;
        }

        public LicenseProvision<T> GetCloudLicenseProvision(string serialNumber)
        {
            // Defaults to no existing license and saveState true.
            return GetCloudLicenseProvision(serialNumber, null, true);
        }

        public LicenseProvision<T> GetCloudLicenseProvision(string serialNumber, bool saveState)
        {
            return GetCloudLicenseProvision(serialNumber, null, saveState);
        }

        public LicenseProvision<T> GetCloudLicenseProvision(string serialNumber, T existingLicense)
        {
            return GetCloudLicenseProvision(serialNumber, existingLicense, true);
        }

        public LicenseProvision<T> GetCloudLicenseProvision(string serialNumber, T existingLicense, bool saveState)
        {
            var registrationNumber = _registrationProvider.GetRegistrationNumber();
            var response = _licenseCloud.GetLicenseInfoFromServer(serialNumber, registrationNumber);
            // Only ServerUnavailable throws. Other failures such as Error or TimedOut fall through
            // to the NotLicensed result at the end, with the response attached.
            if (response.RequestResult.Status == LicenseCloudRequestStatus.ServerUnavailable)
            {
                throw new WebServerUnavailableException("The license server is unavailable.");
            }

            // These two statuses return NotLicensed with no response attached, unlike the final
            // fallback.
            if (response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberNotRegistered || response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberNotActivatedForThisDevice)
            {
                return new LicenseProvision<T>(null, LicenseState.NotLicensed, registrationNumber);
            }

            if (response.RequestResult.Status == LicenseCloudRequestStatus.Success)
            {
                // An existing license is updated in place and keeps its own SerialNumber.
                // Otherwise a new T is created holding only the serial number.
                var licenseDetails = existingLicense ?? new T { SerialNumber = serialNumber };

                licenseDetails.UpdateFromLicenseResponse(response);
                if (saveState)
                {
                    SaveLicense(licenseDetails);
                }

                // The state comes from the response's expiration date, not from the license's
                // stored Expiration.
                return GetProvision(licenseDetails, registrationNumber, response);
            }

            // Four statuses mean the serial itself is unusable (invalid, missing, blank, too
            // large). They report InvalidSerialNumber with the response attached.
            if (response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberInvalid || response.RequestResult.Status == LicenseCloudRequestStatus.NoSerialNumber || response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberIsBlank || response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberToBig)
            {
                return new LicenseProvision<T>(null, LicenseState.InvalidSerialNumber, registrationNumber, response);
            }

            return new LicenseProvision<T>(null, LicenseState.NotLicensed, registrationNumber, response);
        }

        public LicenseProvision<T> GetStoredLicenseProvision()
        {
            return GetStoredLicenseProvision(false);
        }

        /// <summary>
        /// Builds the state from storage, optionally refreshing from the cloud first. The unlock
        /// code and expiry checks at the end run on every path that has a stored serial number.
        /// </summary>
        public virtual LicenseProvision<T> GetStoredLicenseProvision(bool refreshLicense)
        {
            var license = GetStoredLicense();

            var registrationNumber = _registrationProvider.GetRegistrationNumber();

            // A missing license, or one without a serial number, is replaced by a fresh default
            // holding only the registration number. That default is saved, so the first call
            // creates stored license data.
            if (license == null || string.IsNullOrEmpty(license.SerialNumber))
            {
                var defaultLicense = new T { RegistrationNumber = registrationNumber };
                SaveLicense(defaultLicense);

                return new LicenseProvision<T>(defaultLicense, LicenseState.NotLicensed, registrationNumber);
            }

            LicenseResponse response = null;

            // The server is contacted only when refreshLicense is true. Otherwise the state comes
            // from stored data alone.
            if (refreshLicense)
            {
                response = _licenseCloud.GetLicenseInfoFromServer(license.SerialNumber, registrationNumber);

                // When the server no longer knows this serial or device, the unlock code is
                // cleared. The license is saved only when a code was actually removed.
                if (response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberNotRegistered || response.RequestResult.Status == LicenseCloudRequestStatus.SerialNumberNotActivatedForThisDevice)
                {
                    if (!string.IsNullOrEmpty(license.UnlockCode))
                    {
                        license.UnlockCode = string.Empty;
                        SaveLicense(license);
                    }

                    return new LicenseProvision<T>(license, LicenseState.NotLicensed, registrationNumber, response);
                }

                if (response.RequestResult.Status == LicenseCloudRequestStatus.ServerUnavailable)
                {
                    throw new WebServerUnavailableException("The license server is unavailable.");
                }

                // On success the response is merged in and saved before the local checks below.
                // Other statuses, such as Error or TimedOut, leave the stored license as is.
                if (response.RequestResult.Status == LicenseCloudRequestStatus.Success)
                {
                    license.UpdateFromLicenseResponse(response);
                    SaveLicense(license);
                }
            }

            // The unlock code must validate against this device's registration number. An empty or
            // failing code is cleared and saved, even when it was already empty.
            if (string.IsNullOrEmpty(license.UnlockCode) || !_registrationProvider.IsUnlockCodeValid(registrationNumber, license.UnlockCode))
            {
                license.UnlockCode = string.Empty;
                SaveLicense(license);
                return new LicenseProvision<T>(license, LicenseState.NotLicensed, registrationNumber, response);
            }

            // Expiry is checked only after the unlock code passes. An invalid code with a past
            // expiry therefore reports NotLicensed, not Expired.
            if (PastExpiry(license.Expiration))
            {
                return new LicenseProvision<T>(license, LicenseState.Expired, registrationNumber, response);
            }

            return new LicenseProvision<T>(license, LicenseState.Active, registrationNumber, response);
        }

        /// <summary>
        /// Asks the licence server for the newest version this licence may move up to; null when
        /// there is none newer than <paramref name="version"/>.
        /// </summary>
        /// <exception cref="WebServerUnavailableException">The server could not be reached.</exception>
        public DownloadableSoftwareUpdate GetAvailableSoftwareUpdate(Version version, AllowedUpgradeLevel allowedUpgradeLevel, LicenseSource licenseSource)
        {
            var query = "version=" + version + (licenseSource == LicenseSource.Development ? "&devmode=1" : string.Empty);
            string response;
            try
            {
                response = new HttpServer().PostData(LicenseServer.SoftwareUpdateUrl, Encoding.UTF8.GetBytes(query), 5000, "application/x-www-form-urlencoded");
            }
            catch (Exception exception)
            {
                // Only failures of the post itself are wrapped here. Malformed XML or version text
                // later in this method throws its own exception unwrapped.
                throw new WebServerUnavailableException("The update server is unavailable.", exception);
            }

            if (string.IsNullOrEmpty(response))
            {
                return null;
            }
            // With no resolver, parsing the server's reply fetches no external DTDs or entities.
            var document = new XmlDocument { XmlResolver = null };
            document.LoadXml(response);
            // Expects update/version and update/url elements. If either is missing the result is
            // null, not an error.
            var versionNode = document.SelectSingleNode("update/version");
            var urlNode = document.SelectSingleNode("update/url");
            if (versionNode == null || urlNode == null)
            {
                return null;
            }

            var available = new Version(versionNode.InnerText.Trim());
            // Major allows any newer version. Minor requires the same major version. Any other
            // level also requires the same minor version, so from 2.3.1, 2.3.5 is always allowed,
            // 2.4.0 needs Minor or Major, and 3.0.0 needs Major.
            var allowed = available > version &&
                          (allowedUpgradeLevel == AllowedUpgradeLevel.Major ||
                           (available.Major == version.Major && (allowedUpgradeLevel == AllowedUpgradeLevel.Minor || available.Minor == version.Minor)));
            return allowed ? new DownloadableSoftwareUpdate(available, new Uri(urlNode.InnerText.Trim())) : null;
        }

        /// <summary>
        /// Storage hooks for subclasses. SaveLicense is called from most paths above, including
        /// lookups that only read state.
        /// </summary>
        public abstract T GetStoredLicense();

        public abstract void SaveLicense(T license);

        private LicenseProvision<T> GetProvision(T license, string registrationNumber, LicenseResponse response)
        {
            // Chooses Active or Expired from the server's expiration date; a missing date counts
            // as Active.
            return !PastExpiry(response.ExpirationDate) ? new LicenseProvision<T>(license, LicenseState.Active, registrationNumber, response) : new LicenseProvision<T>(license, LicenseState.Expired, registrationNumber, response);
        }

        private static bool PastExpiry(DateTime? expiry)
        {
            if (!expiry.HasValue)
            {
                return false;
            }

            // Compares against local time. A date parsed by LicenseResponse is midnight at the
            // start of its day, so the license counts as expired for the whole of that day.
            return DateTime.Now > expiry.Value;
        }
    }
}
