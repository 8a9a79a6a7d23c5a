namespace SELVEREN.MobileBridge
{
    /// <summary>
    /// The desktop Windows versions told apart for the device-centre download.
    /// </summary>
    public enum OperatingSystemName
    {
        Other,
        Xp,
        WindowsXP = Xp,
        Vista,
        Seven
    }
}
