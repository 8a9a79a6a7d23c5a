namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// The special folders of a Windows Mobile device.
    /// </summary>
    public enum WindowsMobileFolder
    {
        ApplicationData,
        Desktop,
        Favorites,
        Fonts,
        MyDocuments,
        MyPictures,
        ProgramFiles,
        StartMenu,
        Startup,
        Windows
    }

    /// <summary>
    /// How a window on the device is looked for: by its title or by its class name.
    /// </summary>
    public enum WindowQueryType
    {
        Title,
        Class
    }

    /// <summary>
    /// The device's RAPI policy (security policy 0x1001).
    /// </summary>
    public enum RapiSecurityPolicy
    {
        Disabled = 0,
        Allowed = 1,
        Restricted = 2
    }

    /// <summary>
    /// The device's security model (privileged applications policy 0x101B).
    /// </summary>
    public enum WindowsMobileSecurityModel
    {
        TwoTier = 0,
        OneTier = 1
    }
}
