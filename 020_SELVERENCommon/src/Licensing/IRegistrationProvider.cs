namespace SELVEREN.Common.Licensing
{
    public interface IRegistrationProvider
    {
        string GetRegistrationNumber();
        /// <summary>
        /// Checks an unlock code against the registration number it was issued for.
        /// </summary>
        bool IsUnlockCodeValid(string registrationNumber, string unlockCode);
    }

    public enum LicenseSource
    {
        Production = 0,
        Development,
        None
    }
}
