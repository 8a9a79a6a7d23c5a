namespace SELVEREN.Common.Licensing
{
    /// <summary>
    /// Success is zero; every other value is a reason activation did not succeed.
    /// </summary>
    public enum ActivationResult
    {
        Success = 0,
        InvalidSerialNumber,   
        MultipleActivations,
        Error,
        InvalidUnlockCode,
        Expired,

        // Names the callers also use for the same results.
        Ok = Success,
        Activated = Success,
        AlreadyActivated = MultipleActivations,
        Unnecessary = MultipleActivations,
        Failed = Error,
        UnregisteredVersion = Error,
    }

    public enum LicenseState
    {
        Active = 0,
        NotLicensed,
        Expired,
        InvalidSerialNumber,

        // Names the callers also use for the same states.
        Ok = Active,
        Valid = Active,
        Licensed = Active,
        Success = Active,
        ValidSerialNumber = Active,
        Unlicensed = NotLicensed,
        NotActivated = NotLicensed,
        ExpiredLicense = Expired,
        InvalidSerial = InvalidSerialNumber,
    }
}
