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
    }

    public enum LicenseState
    {
        Active = 0,
        NotLicensed,
        Expired,
        InvalidSerialNumber
    }
}
