using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Devices;
using System.IO;
using System.Xml;
using SELVEREN.Common.Serialization;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.MobileBridge
{
    /// <summary>
    /// Reads the per-application XML records that installed apps leave on the device.
    /// </summary>
    public class InstalledApplicationFinder
    {
        private const string INSTALLED_APPS_PATH = @"\Application Data\Velviza Systems\Installed Apps";

        private readonly List<InstalledApplication> _installedApps;
        private readonly IMobileDevice _mobileDevice;

        /// <summary>
        /// Initializes a new instance of the <see cref="InstalledApplicationFinder"/> class.
        /// </summary>
        /// <param name="mobileDevice">The connected mobile device.</param>
        /// <exception cref="ArgumentNullException">mobileDevice is null.</exception>
        public InstalledApplicationFinder(IMobileDevice mobileDevice)
        {
            if (mobileDevice == null)
            {
                throw new ArgumentNullException("mobileDevice");
            }

            _mobileDevice = mobileDevice;
            _installedApps = new List<InstalledApplication>();
        }

        /// <summary>
        /// Gets the list of installed applications that were retrieved by the <see
        /// cref="FindInstalledApplications"/> method.
        /// </summary>
        /// <remarks>
        /// The <see cref="FindInstalledApplications"/> method must be called first to retrieve a
        /// list of installed applications.
        /// </remarks>
        /// <value>The read-only list of installed applications that were found.</value>
        public ReadOnlyCollection<InstalledApplication> InstalledApplications
        {
            get
            {
                // A new wrapper over the live list on each call. It reflects later Find calls, and
                // it is empty before the first call.
                return new ReadOnlyCollection<InstalledApplication>(_installedApps);
            }
        }

        /// <summary>
        /// Retrieves the list of installed applications.
        /// </summary>
        /// <remarks>
        /// The <see cref="InstalledApplications"/> property can be used to retrieve the list
        /// of installed applications found by this method.
        /// </remarks>
        public void FindInstalledApplications()
        {
            // Clearing first means a missing folder or a total failure leaves an empty list rather
            // than stale results.
            _installedApps.Clear();

            if (!_mobileDevice.FileSystem.Directory.Exists(INSTALLED_APPS_PATH))
            {
                return;
            }

            // The final argument passes true; its meaning is set by the device file system API.
            string[] installedAppsXmlFileNames = _mobileDevice.FileSystem.Directory.GetFiles(INSTALLED_APPS_PATH, "*.xml", true);
            if (installedAppsXmlFileNames.Length > 0)
            {
                var xmlSerializer = new XmlSerializer<InstalledApplication>();
                foreach (string installedAppsXmlFileName in installedAppsXmlFileNames)
                {
                    try
                    {
                        // Opened with ReadWrite access even though the file is only read.
                        using (Stream stream = _mobileDevice.FileSystem.File.Open(installedAppsXmlFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
                        {
                            InstalledApplication installedApplication = xmlSerializer.Deserialize(stream);
                            _installedApps.Add(installedApplication);
                        }
                    }
                    // The exceptions are caught so in case only some of the applications in the install
                    // path cannot be retrieved, it will continue retrieving the rest instead of failing
                    // the whole process.
                    catch (RapiException)
                    {
                    }
                    catch (MobileDeviceException)
                    {
                    }
                    catch (IOException)
                    {
                    }
                    catch (XmlException)
                    {
                    }
                    catch (InvalidOperationException)
                    {
                    }
                }
            }
        }
    }
}
