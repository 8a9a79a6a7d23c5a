namespace SELVEREN.MobileBridge
{
    /// <summary>
    /// The install state of a package (or custom action) while an application is deployed.
    /// </summary>
    public enum SmartCabInstallState
    {
        NotInstalled,
        Installing,
        Installed,
        Successful,
        Error
    }
}
