/*
 * Reads the desktop mobile-device sync software's registry key under HKEY_LOCAL_MACHINE once, in
 * the static constructor. It exposes whether that software is installed and which version.
 * GetInstallUrl picks a download link from the operating system name and whether it is 64-bit.
 */
using System;
using Microsoft.Win32;

namespace SELVEREN.MobileBridge
{
    public static class WindowsMobileDeviceCenter
    {
        private const string WMDC_BUILD_NUMBER_VALUE_NAME = "BuildNumber";
        private const string WMDC_MAJOR_VERSION_VALUE_NAME = "MajorVersion";
        private const string WMDC_MINOR_VERSION_VALUE_NAME = "MinorVersion";
        private const string WMDC_SERVICES_KEY = @"SOFTWARE\Microsoft\Windows CE Services";
        private const string XP_ACTIVE_SYNC_URL = "http://www.microsoft.com/download/en/details.aspx?displaylang=en&id=15"; // XP
        private const string VISTA_32_WMDC_URL = "http://www.microsoft.com/download/en/details.aspx?id=14"; // Seven, Vista
        private const string VISTA_64_WMDC_URL = "http://www.microsoft.com/download/en/details.aspx?displaylang=en&id=3182"; // Seven, Vista

        static WindowsMobileDeviceCenter()
        {
            // The check runs once per process, so an install made later is not seen until the next
            // start.
            using (RegistryKey centerKey = Registry.LocalMachine.OpenSubKey(WMDC_SERVICES_KEY))
            {
                // A missing key means the software is not installed, and InstalledVersion is null.
                if (centerKey == null)
                {
                    InstalledVersion = null;
                    IsInstalled = false;
                }
                else
                {
                    // Each missing value defaults to 0, so a key with no values gives version
                    // 0.0.0. The cast expects DWORD values; any other value type would make the
                    // static constructor throw.
                    int majorVersion = (int)centerKey.GetValue(WMDC_MAJOR_VERSION_VALUE_NAME, 0);
                    int minorVersion = (int)centerKey.GetValue(WMDC_MINOR_VERSION_VALUE_NAME, 0);
                    int buildNumber = (int)centerKey.GetValue(WMDC_BUILD_NUMBER_VALUE_NAME, 0);
                    InstalledVersion = new Version(majorVersion, minorVersion, buildNumber);
                    IsInstalled = true;
                }
            }
        }

        /// <summary>
        /// Gets the installed version.
        /// </summary>
        /// <value>The installed version.</value>
        public static Version InstalledVersion { get; private set; }

        public static bool IsInstalled { get; private set; }

        /// <summary>
        /// Windows XP gets one link, and Vista and Windows 7 get the 64-bit or 32-bit link. Any
        /// other system gets an empty string.
        /// </summary>
        public static string GetInstallUrl()
        {
            switch (Windows.OperatingSystemName)
            {
                case OperatingSystemName.Xp:
                    return XP_ACTIVE_SYNC_URL;
                case OperatingSystemName.Vista:
                case OperatingSystemName.Seven:
                    if (Windows.Is64BitOperatingSystem)
                    {
                        return VISTA_64_WMDC_URL;
                    }
                    return VISTA_32_WMDC_URL;
                default:
                    return String.Empty;
            }
        }
    }
}
