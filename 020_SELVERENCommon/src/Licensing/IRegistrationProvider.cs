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
        // The name the preferences use for no choice made: the production server.
        None = Production,
    }
}
