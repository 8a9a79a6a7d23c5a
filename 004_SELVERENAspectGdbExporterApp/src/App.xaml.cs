/*
 * Reads a project name, a GUID and a source folder from the command-line arguments at startup. It
 * copies that folder into a fresh folder under the system temp path, opens the copied project
 * database there, and publishes its storage through the static ProjectStorage property. On exit,
 * the project is disposed and the temp copy is deleted, so both handlers depend on the _project
 * and _tempProjectDirectory fields.
 */
using System;
using System.IO;
using System.Windows;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Projects;
using MessageBox = System.Windows.MessageBox;

namespace SELVEREN.Aspect.GdbExporterApp {
    /// <summary>
    /// Interaction logic for App.xaml 
    /// </summary>
    public partial class App  {
        private string _tempProjectDirectory;
        private SqlCeProject _project;

        private void OnApplicationStartup(object sender, StartupEventArgs e) {
            // With fewer than three arguments the app shuts down before either field is set, so
            // OnAppExit finds both null and does nothing.
            if (e.Args.Length < 3) {
                MessageBox.Show("Could not determine project to export", "Error", MessageBoxButton.OK, MessageBoxImage.Error);
                Current.Shutdown();
                return;
            }

            ProjectInfo projectInfo = new ProjectInfo { Name = e.Args[0], Id = new Guid(e.Args[1]) };
            string sourceDirectory = e.Args[2];

            string temp = Path.GetTempPath();
            

            string folderName = Path.GetFileNameWithoutExtension(sourceDirectory);
            // A path ending in a separator, such as "C:\Projects\Alpha\", yields an empty name, so
            // a random folder name is used instead.
            if(String.IsNullOrEmpty(folderName)) folderName = Path.GetRandomFileName();

            _tempProjectDirectory = Path.Combine(temp, folderName);

            // Removing a leftover copy first keeps stale files from mixing with the new copy.
            if(Directory.Exists(_tempProjectDirectory)) Directory.Delete(_tempProjectDirectory, true);
            

            Directory.CreateDirectory(_tempProjectDirectory);
            CopyDirectory(sourceDirectory, _tempProjectDirectory);

            // For the name "Alpha", this points at "Alpha." plus the project extension inside the
            // temp copy.
            string sqlceFilePath = Path.Combine(_tempProjectDirectory, String.Format("{0}.{1}", projectInfo.Name, FileExtensions.Project));
            
            _project = new SqlCeProject(sqlceFilePath, null);
            _project.Open();
            ProjectStorage = _project.Storage;

        }


        /// <summary>
        /// Only the top level is handled: subfolders are created empty, and files named "open" with
        /// any extension are not copied.
        /// </summary>
        private void CopyDirectory(string sourcePath, string destinationPath) {
            foreach (string path in Directory.GetDirectories(sourcePath, "*", SearchOption.TopDirectoryOnly)) {
                Directory.CreateDirectory(path.Replace(sourcePath, destinationPath));
            }

            foreach (string path in Directory.GetFiles(sourcePath, "*.*", SearchOption.TopDirectoryOnly)) {

                if (Path.GetFileNameWithoutExtension(path) == "open") continue;
                File.Copy(path, path.Replace(sourcePath, destinationPath), true);
            }
        }


        /// <summary>
        /// Set only in OnApplicationStartup, so it stays null if startup stopped early.
        /// </summary>
        public static IProjectStorage ProjectStorage { get; private set; }

        private void OnAppExit(object sender, ExitEventArgs e) {
            if (_project != null) _project.Dispose();
            if (_tempProjectDirectory != null && Directory.Exists(_tempProjectDirectory)) Directory.Delete(_tempProjectDirectory, true);
        }
    }
}
