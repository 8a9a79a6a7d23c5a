/*
 * Recursively scans a root directory for XML application descriptors and deserializes each one
 * into a DeployableApplication held in an internal list. FindDeployableApplications clears that
 * list and then runs the scan, so DeployableApplications and GetDeployableApplicationFromList show
 * results only after it has been called. Each descriptor's cab folder is taken from where its XML
 * file was found, and its custom action folders are resolved to local system paths. Files that
 * fail to parse are logged to debug output and skipped.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using SELVEREN.MobileBridge.Types;
using Environment = System.Environment;

namespace SELVEREN.MobileBridge
{
    public class DeployableApplicationFinder
    {
        /// <summary>
        /// Filled only by Find, and cleared at the start of each FindDeployableApplications call so
        /// repeated scans do not pile up duplicates.
        /// </summary>
        private readonly List<DeployableApplication> _deployableApplications;

        public DeployableApplicationFinder(string rootDirectory)
        {
            RootDirectory = rootDirectory;
            _deployableApplications = new List<DeployableApplication>();
        }

        /// <summary>
        /// Returns the first application whose Name matches exactly (ordinal, case-sensitive), or
        /// null when none does; if two descriptors share a name, the one found earlier wins.
        /// </summary>
        public DeployableApplication GetDeployableApplicationFromList(string applicationName)
        {
            return _deployableApplications.Find(d => (d.Name == applicationName));
        }

        public string RootDirectory { get; set; }

        /// <summary>
        /// Wraps the live list rather than copying it, so a later scan changes what an earlier
        /// returned collection shows.
        /// </summary>
        public ReadOnlyCollection<DeployableApplication> DeployableApplications
        {
            get { return new ReadOnlyCollection<DeployableApplication>(_deployableApplications); }
        }

        public void FindDeployableApplications()
        {
            if (string.IsNullOrEmpty(RootDirectory))
            {
                throw new InvalidOperationException("The root directory name cannot be empty.");
            }

            _deployableApplications.Clear();
            
            Find(RootDirectory);
        }

        private void Find(string directory)
        {
            // Custom action files and cab package files (jsrapi_x.xml) are skipped.

            if (Directory.Exists(directory))
            {
                // Searches all subdirectories; when the directory does not exist, the method
                // returns with the list left empty.
                string[] configFileNames = Directory.GetFiles(directory, "*.xml", SearchOption.AllDirectories);
                foreach (string configFileName in configFileNames)
                {
                    // The CustomAction test is case-sensitive and applies to the whole path, so a
                    // file under a folder named CustomActions is also skipped; the second test
                    // ignores case, so \apps\JSRAPI_1.xml is skipped.
                    if ((configFileName.Contains("CustomAction") == false) &&
                        (configFileName.IndexOf("jsrapi", StringComparison.OrdinalIgnoreCase) == -1))
                    {
                        try
                        {
                            DeployableApplication application = DeployableApplication.Deserialize(configFileName);
                            // The descriptor does not carry its cab's folder, so the location of
                            // the XML file is used; FullCabPath depends on this.
                            application.Cab.DirectoryPath = Path.GetDirectoryName(configFileName);

                            // Action folders are resolved before the application is added, because
                            // CopyFilesCustomAction.DoAction refuses to run with an empty
                            // ActionFolder.
                            if (application.HasCustomAction)
                            {
                                SetCustomActionPaths(ref application);
                            }
                            
                            _deployableApplications.Add(application);
                        }
                        catch(InvalidOperationException e)
                        {
                            // Error parsing configuration file.
                            Debug.WriteLine(string.Format("Error parsing file: {0} {1}", configFileName, e.Message));
                        }
                        catch(XmlException e)
                        {
                            Debug.WriteLine(string.Format("Error parsing file: {0} {1}", configFileName, e.Message));
                        }
                        catch (IOException ex)
                        {
                            Debug.WriteLine(string.Format("Error parsing file: {0} {1}", configFileName, ex.Message));
                        }
                        catch (Exception ex)
                        {
                            Debug.WriteLine(string.Format("Error parsing file: {0} {1}", configFileName, ex.Message));
                        }
                    }
                }
            }
        }

        private void SetCustomActionPaths(ref DeployableApplication deployableApplication)
        {
            foreach (CustomAction action in deployableApplication.CustomActions)
            {
                action.ActionFolder = GetLocalSystemPath(action.ActionFileRootPath);
            }
        }

        /// <summary>
        /// Maps a root path type to a local folder; an enum value with no matching case returns an
        /// empty string.
        /// </summary>
        private string GetLocalSystemPath(ActionRootPathType actionRootPathType)
        {
            string actionFilePath = string.Empty;
            switch (actionRootPathType)
            {
                case ActionRootPathType.RunningDirectory:
                    // CodeBase is a file URI; GetDirectoryName turns its slashes into backslashes,
                    // which leaves a 'file:\' prefix that is then stripped to give a plain path.
                    actionFilePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase).Replace("file:\\", string.Empty);
                    break;

                case ActionRootPathType.ApplicationData:
                    actionFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                    break;

                case ActionRootPathType.SharedDocuments:
                    actionFilePath = GetShellFolderPath("Common Documents");
                    break;

                case ActionRootPathType.UserDocuments:
                    actionFilePath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    break;
            }

            return actionFilePath;
        }

        private string GetShellFolderPath(string folderKey)
        {
            using (Microsoft.Win32.RegistryKey registryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders"))
            {
                if (registryKey != null)
                {
                    // Registry.GetValue returns its third argument when the named value is
                    // missing, so the caller then receives that message text instead of a path.
                    return Convert.ToString(Microsoft.Win32.Registry.GetValue(registryKey.Name, folderKey, "Folder key not found"));
                }
            }

            return (string.Empty);
        }
    }
}
