/*
 * Tracks the applications installed on a handheld in two maps keyed by name, one for versions and
 * one for display versions, and reads and writes that state as XML. Presence in the version map is
 * what counts as installed. Every query and update checks that map first and throws
 * InvalidOperationException for an unknown name. Serialize writes InstalledApplications under an
 * InstalledApplicationState root, and Deserialize rebuilds a state by passing each entry it reads
 * to AddApp.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Xml.Serialization;
using System.Linq;

namespace SELVEREN.MobileBridge
{
    public class HandheldInstallState
    {
        private readonly Dictionary<string, string> _versions;
        /// <summary>
        /// Kept parallel to _versions by AddApp, RemoveApp and the list constructor, but
        /// UpdateAppVersion does not touch it.
        /// </summary>
        private readonly Dictionary<string, string> _displayVersions;

        public HandheldInstallState()
        {
            _versions = new Dictionary<string, string>();
            _displayVersions = new Dictionary<string, string>();
        }

        public void ClearList()
        {
            _versions.Clear();
            _displayVersions.Clear();
        }

        public HandheldInstallState(IEnumerable<InstalledApplication> installedApps)
        {
            _versions = new Dictionary<string, string>();
            _displayVersions = new Dictionary<string, string>();
            if (installedApps != null)
            {
                foreach (InstalledApplication app in installedApps)
                {
                    // Duplicate names are tolerated here: the first entry for a name is kept and
                    // later ones are ignored.
                    if (!_versions.ContainsKey(app.Name))
                    {
                        _versions.Add(app.Name, app.Version);
                        _displayVersions.Add(app.Name, app.DisplayVersion);
                    }
                }
            }
            else
            {
                throw new ArgumentNullException("installedApps", "The list of installed apps cannot be null.");
            }
        }

        public ReadOnlyCollection<InstalledApplication> InstalledApplications
        {
            get
            {
                // Built fresh on every read from _versions through the name-and-version
                // constructor, so display versions are not passed into these objects.
                var appList = new List<InstalledApplication>(_versions.Count);
                foreach (KeyValuePair<string, string> entry in _versions)
                {
                    appList.Add(new InstalledApplication(entry.Key, entry.Value));
                }

                return new ReadOnlyCollection<InstalledApplication>(appList);
            }
        }

        public bool IsAppInstalled(string appName)
        {
            return _versions.ContainsKey(appName);
        }

        public string GetAppVersion(string appName)
        {
            if (!_versions.ContainsKey(appName))
            {
                throw new InvalidOperationException("The application is not installed.");
            }

            return _versions[appName];
        }

        public string GetAppDisplayVersion(string appName)
        {
            if (!_displayVersions.ContainsKey(appName))
            {
                throw new InvalidOperationException("The application is not installed.");
            }

            return _displayVersions[appName];
        }

        public void UpdateAppVersion(string appName, string newVersion)
        {
            if (!_versions.ContainsKey(appName))
            {
                throw new InvalidOperationException("The application is not installed.");
            }

            if (!InstalledApplication.IsValidVersionString(newVersion))
            {
                throw new InvalidOperationException("The specified version string is not valid.");
            }

            // Only the version changes; the display version keeps whatever AddApp or the
            // constructor stored.
            _versions[appName] = newVersion;
        }

        public void AddApp(InstalledApplication installedApplication)
        {
            // Dictionary.Add throws ArgumentException for a name that is already present, and
            // because it runs first, a duplicate leaves both maps unchanged.
            _versions.Add(installedApplication.Name, installedApplication.Version);
            _displayVersions[installedApplication.Name] = installedApplication.DisplayVersion;
        }

        public void RemoveApp(string appName)
        {
            if (!_versions.ContainsKey(appName))
            {
                throw new InvalidOperationException("The application is not installed.");
            }

            _versions.Remove(appName);
            _displayVersions.Remove(appName);
        }

        public bool IsInstalledAppOlder(string appName, string version)
        {
            if (!_versions.ContainsKey(appName))
            {
                throw new InvalidOperationException("The application is not installed.");
            }

            // Version parsing throws on malformed strings. The result is true only when the given
            // version is strictly newer. Against installed 1.2.0, version 1.10.0 gives true
            // because parts compare as numbers, and an equal version gives false. Against
            // installed 1.2, version 1.2.0 gives true because a missing part ranks below 0.
            var newVersion = new Version(version);
            var installedVersion = new Version(_versions[appName]);

            return newVersion.CompareTo(installedVersion) > 0;
        }

        public static void Serialize(HandheldInstallState state, string outputFile)
        {
            // FileMode.Create overwrites an existing file.
            using (var fs = new FileStream(outputFile, FileMode.Create))
            {
                var appList = new List<InstalledApplication>(state.InstalledApplications);
                var serializer = new XmlSerializer(typeof(List<InstalledApplication>), new XmlRootAttribute("InstalledApplicationState"));
                var namespaces = new XmlSerializerNamespaces();
                // Declares the ia prefix for the installed-application namespace in the written
                // XML.
                namespaces.Add("ia", "urn:velviza:datalink:installedapplication");
                serializer.Serialize(fs, appList, namespaces);
            }
        }

        public static HandheldInstallState Deserialize(string inputFile)
        {
            var installState = new HandheldInstallState();
            using (var fs = new FileStream(inputFile, FileMode.Open))
            {
                var root = new XmlAttributes();
                // The root element name must match the one Serialize writes, or deserialization
                // fails.
                root.XmlRoot = new XmlRootAttribute("InstalledApplicationState");
                var overrides = new XmlAttributeOverrides();
                overrides.Add(typeof(List<InstalledApplication>), root);
                var serializer = new XmlSerializer(typeof(List<InstalledApplication>), overrides);

                var appList = (List<InstalledApplication>)serializer.Deserialize(fs);

                foreach (InstalledApplication app in appList)
                {
                    // A name that appears twice in the file makes AddApp throw, so the whole load
                    // fails.
                    installState.AddApp(app);
                }
            }

            return installState;
        }
    }
}
