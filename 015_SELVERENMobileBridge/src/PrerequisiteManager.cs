/*
 * Decides which runtime cabs a deployable application still needs on a connected device by reading
 * the device registry. GetPrerequisitesList checks each requirement flag and probes the matching
 * registry key. For each component found missing or too old, it adds a SmartDeviceCab that points
 * into a subfolder of the prerequisite root. The list always comes out in this order: .NET Compact
 * Framework, SQL Server Compact, its replication component, then the ArcGIS runtime. Every probe
 * returns false on any error, so an unreadable registry leads to the cab being listed rather than
 * skipped.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.MobileBridge
{
    public class PrerequisiteManager
    {
        private const string ARCGIS_RUNTIME_CAB_FILE_NAME = "AGMRuntime.cab";
        private const string ARCGIS_RUNTIME_DIRECTORY = "ArcGISMobileRuntime";
        private const string ARCGIS_RUNTIME_DISPLAY_NAME = "ArcGIS® Mobile Runtime 10.1.1";
        private const string ARCGIS_MOBILE_INSTALL_DIR_VALUE_NAME = "InstallDir";

        private const string ARCGIS_RUNTIME_KEY = @"\Software\ESRI\Mobile10.1.1";

        private const string NETCF_CAB_FILE = @"NetCFv35.wm.armv4i.cab";
        private const string NETCF_DIRECTORY = "CompactFramework";
        private const string NETCF_DISPLAY_NAME = @"Microsoft® .NET Compact Framework 3.5 Service Pack 1";

        /// <summary>
        /// These three-part versions leave Revision undefined, and Version comparison ranks an
        /// undefined part below any defined one. So 3.3.7283.0 meets the first requirement, and
        /// 3.5.5692.0 meets the second.
        /// </summary>
        private static readonly Version NETCF_REQUIRED_VERSION = new Version(3, 3, 7283);
        private static readonly Version SQLCE_REQUIRED_VERSION = new Version(3, 5, 5692);

        private const string NETCF_REGISTRY_KEY = @"\Software\Microsoft\.NETCompactFramework";

        private const string SQLCE_CAB_FILE_NAME = @"sqlce.ppc.wce5.armv4i.cab";
        private const string SQLCE_DIRECTORY = "SqlCe";
        private const string SQLCE_DISPLAY_NAME = "Microsoft® SQL Server Compact 3.5 Service Pack 2";
        private const string SQLCE_MAJOR_VERSION_VALUE_NAME = "MajorVersion";
        private const string SQLCE_MINOR_VERSION_VALUE_NAME = "MinorVersion";
        private const string SQLCE_REG_KEY_PATH = @"\SOFTWARE\Microsoft\Microsoft SQL Server Compact Edition\v3.5";
        private const string SQLCE_REPL_CAB_FILE_NAME = @"sqlce.repl.ppc.wce5.armv4i.cab";
        private const string SQLCE_REPL_DISPLAY_NAME = "Microsoft® SQL Server Compact Replication 3.5 Service Pack 2";
        private const string SQLCE_REPL_REG_KEY_PATH = @"\Software\Microsoft\Microsoft SQL server Compact Edition v3.5 Replication";
        private const int SQLCE_REQUIRED_SERVICE_PACK_LEVEL = 2;
        private const string SQLCE_SERVICE_PACK_VALUE_NAME = "ServicePackLevel";
        private const string SQLCE_VERSION_VALUE_NAME = "Version";

        /// <summary>
        /// Root folder whose CompactFramework, SqlCe and ArcGISMobileRuntime subfolders hold the
        /// prerequisite cabs.
        /// </summary>
        private readonly string _prerequisiteRootDirectory;
        private readonly IWindowsMobileDevice _windowsMobileDevice;

        public PrerequisiteManager(IWindowsMobileDevice windowsMobileDevice, string prerequisiteRootDirectory)
        {
            if (windowsMobileDevice == null)
                throw new ArgumentNullException("windowsMobileDevice");
            // An empty root is rejected with the same exception as a null one.
            if (string.IsNullOrEmpty(prerequisiteRootDirectory))
                throw new ArgumentNullException("prerequisiteRootDirectory");

            _windowsMobileDevice = windowsMobileDevice;
            _prerequisiteRootDirectory = prerequisiteRootDirectory;
        }

        /// <summary>
        /// Only missing parts are listed. An application that needs nothing, or a device that
        /// already has everything, gives an empty list. application must not be null.
        /// </summary>
        public IList<SmartDeviceCab> GetPrerequisitesList(DeployableApplication application)
        {
            var prerequisitesList = new List<SmartDeviceCab>();

            if (application.RequiresNetCf && !IsNetCFInstalled(_windowsMobileDevice.Registry))
            {
                var prerequisiteDirPath = Path.Combine(_prerequisiteRootDirectory, NETCF_DIRECTORY);
                var prerequisite = new SmartDeviceCab(prerequisiteDirPath, NETCF_DISPLAY_NAME, NETCF_CAB_FILE, true) { PrerequisiteName = "netcf" };
                prerequisitesList.Add(prerequisite);
            }

            // SQL Server Compact and its replication component share the SqlCe folder. They are
            // checked independently, so either one or both may be added.
            if (application.RequiresSqlCe)
            {
                var prerequisiteDirPath = Path.Combine(_prerequisiteRootDirectory, SQLCE_DIRECTORY);

                if (!IsSqlCeInstalled(_windowsMobileDevice.Registry))
                {
                    var prerequisite = new SmartDeviceCab(prerequisiteDirPath, SQLCE_DISPLAY_NAME, SQLCE_CAB_FILE_NAME, true) { PrerequisiteName = "sqlce" };
                    prerequisitesList.Add(prerequisite);
                }

                if (!IsSqlCeReplInstalled(_windowsMobileDevice.Registry))
                {
                    var prerequisite = new SmartDeviceCab(prerequisiteDirPath, SQLCE_REPL_DISPLAY_NAME, SQLCE_REPL_CAB_FILE_NAME, true) { PrerequisiteName = "sqlcerepl" };
                    prerequisitesList.Add(prerequisite);
                }
            }
            if (application.RequiresArcGisRuntime && !IsArcGisRuntimeInstalled(_windowsMobileDevice.Registry))
            {
                var prerequisiteDirPath = Path.Combine(_prerequisiteRootDirectory, ARCGIS_RUNTIME_DIRECTORY);
                var prerequisite = new SmartDeviceCab(prerequisiteDirPath, ARCGIS_RUNTIME_DISPLAY_NAME, ARCGIS_RUNTIME_CAB_FILE_NAME, true) { PrerequisiteName = "arcgisruntime" };
                prerequisitesList.Add(prerequisite);
            }

            return prerequisitesList;
        }

        /// <summary>
        /// The runtime counts as installed when the InstallDir value under the runtime key holds
        /// non-whitespace text. A missing key or any exception in the probe lands in the catch and
        /// returns false.
        /// </summary>
        private static bool IsArcGisRuntimeInstalled(IMobileDeviceRegistry mobileDeviceRegistry)
        {
            try
            {
                using (var percRegistryKey = mobileDeviceRegistry.LocalMachine.OpenSubKey(ARCGIS_RUNTIME_KEY))
                {
                    // A stored value that is not a string makes the cast throw, which also ends in
                    // the catch.
                    var installMainPath = (string)percRegistryKey.GetValue(ARCGIS_MOBILE_INSTALL_DIR_VALUE_NAME, string.Empty);
                    return !string.IsNullOrWhiteSpace(installMainPath);
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Every value name shaped like a four-part version is compared, and any one meeting the
        /// requirement is enough. A missing key, no matching names, or any
        /// registry error returns false.
        /// </summary>
        private static bool IsNetCFInstalled(IMobileDeviceRegistry mobileDeviceRegistry)
        {
            try
            {
                using (var netCfRegistryKey = mobileDeviceRegistry.LocalMachine.OpenSubKey(NETCF_REGISTRY_KEY))
                {
                    if (netCfRegistryKey != null)
                    {
                        // The pattern is anchored only at the start, so any value name that begins
                        // with four dot-separated numbers matches, such as 3.5.7283.0.
                        var regex = new Regex("^\\d+\\.\\d+\\.\\d+\\.\\d+", RegexOptions.Compiled);
                        var subKeys = netCfRegistryKey.GetValueNames();
                        foreach (var subKey in subKeys)
                        {
                            if (regex.Match(subKey).Success)
                            {
                                // Example: 3.5.7283.0 parses and exceeds 3.3.7283, so the check
                                // succeeds at the first such name.
                                var versionInRegistry = new Version(subKey);
                                if (versionInRegistry >= NETCF_REQUIRED_VERSION)
                                    return true;
                            }
                        }
                    }
                }
            }
            catch
            {
                return false;
            }

            return false;
        }

        private static bool IsSqlCeInstalled(IMobileDeviceRegistry mobileDeviceRegistry)
        {
            try
            {
                using (var sqlCeRegistryKey = mobileDeviceRegistry.LocalMachine.OpenSubKey(SQLCE_REG_KEY_PATH))
                {
                    if (sqlCeRegistryKey != null)
                    {
                        var servicePackLevel = (int)sqlCeRegistryKey.GetValue(SQLCE_SERVICE_PACK_VALUE_NAME, 0);
                        var versionInRegistry = new Version((string)sqlCeRegistryKey.GetValue(SQLCE_VERSION_VALUE_NAME, "0.0.0.0"));
                        return versionInRegistry >= SQLCE_REQUIRED_VERSION && servicePackLevel >= SQLCE_REQUIRED_SERVICE_PACK_LEVEL;
                    }
                }
            }
            catch { return false; }

            return false;
        }

        private static bool IsSqlCeReplInstalled(IMobileDeviceRegistry mobileDeviceRegistry)
        {
            try
            {
                using (var sqlCeReplRegistryKey = mobileDeviceRegistry.LocalMachine.OpenSubKey(SQLCE_REPL_REG_KEY_PATH))
                {
                    if (sqlCeReplRegistryKey != null)
                    {
                        // Only MajorVersion and MinorVersion are read, and each is compared on its
                        // own against the 3 and 5 taken from SQLCE_REQUIRED_VERSION. Values of 3
                        // and 5 pass. An absent value defaults to 0 and fails.
                        var majorVersion = (int)sqlCeReplRegistryKey.GetValue(SQLCE_MAJOR_VERSION_VALUE_NAME, 0);
                        var minorVersion = (int)sqlCeReplRegistryKey.GetValue(SQLCE_MINOR_VERSION_VALUE_NAME, 0);
                        if (majorVersion >= SQLCE_REQUIRED_VERSION.Major && minorVersion >= SQLCE_REQUIRED_VERSION.Minor)
                            return true;
                    }
                }
            }
            catch { return false; }

            return false;
        }
    }
}
