/*
 * Contract for a license server: activating a license for a registration number and program
 * version, and fetching license details by serial number, with the status codes requests report.
 */
using System;

namespace SELVEREN.Common.Licensing
{
    public interface ILicenseCloud
    {
        LicenseResponse ActivateLicense(License license, string registrationNumber, Version version);
        LicenseResponse GetLicenseInfoFromServer(string serialNumber, string registrationNumber);
    }

    public enum LicenseCloudRequestStatus
    {
        Error = -1,
        NoError = 0,
        Success = NoError,
        NoSerialNumber,
        SerialNumberToBig,
        SerialNumberInvalid,
        SerialNumberNotRegistered,
        LicenseExpired,
        SerialNumberNotActivatedForThisDevice,
        WarningInstalledSerialNumOnMoreThanOneDevice,
        /// <summary>
        /// Numbering jumps here: 16 and 17, then 32, 33 and 34 below; Success shares 0 with
        /// NoError.
        /// </summary>
        SerialNumberIsBlank = 16,
        RegistrationNumberIsBlank,
        SerialNumberNotValid = 32,
        TimedOut,
        ServerUnavailable,
    }
}
