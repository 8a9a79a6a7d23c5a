/*
 * Backs the preferences page: it holds the measure unit and the project data folder, both loaded
 * from the shared Preferences object at construction and written back as XML to
 * Locations.PreferencesPath. Each measure unit assignment is saved at once. A new project data
 * path is only staged: it sets ProjectDataPathChanged, which enables the save command. Saving the
 * path copies the old folder's contents into the new one, persists the path, repoints the catalog
 * and project managers through Locations and broadcasts an UpdateLocation notification. On
 * failure, both the view model and the preferences go back to the old path.
 */
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using GalaSoft.MvvmLight.Messaging;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class PreferencesViewModel : PageViewModel
    {
        /// <summary>
        /// Set when ProjectDataPath receives a value that differs from the stored one, and used as
        /// the save command's can-execute result. Only a successful SaveProjectDataPathPreferences
        /// clears it, so setting the path back to its stored value leaves it true.
        /// </summary>
        public bool ProjectDataPathChanged;

        #region Private member fields

        private readonly CatalogManager _catalogManager;
        private readonly ProjectManager _projectManager;
        private ObservableCollection<string> _availableMeasureUnits;
        private ICommand _getProjectDataPathCommand;
        private MeasureUnit _measureUnit;
        private string _projectDataPath;
        private Visibility _projectDataPathVisibility;
        private ICommand _saveProjectDataPathCommand;
        private ICommand _showProjectDataPathCommand;

        #endregion

        /// <summary>
        /// Resolved once from App.Kernel. Its ProjectDataPath is the value the ProjectDataPath
        /// setter compares against, and it changes only after the copy succeeds.
        /// </summary>
        private readonly Preferences _preferences;

        public PreferencesViewModel(CatalogManager catalogManager, ProjectManager projectManager)
            : base(true)
        {
            if (catalogManager == null)
            {
                throw new ArgumentNullException("catalogManager");
            }

            if (projectManager == null)
            {
                throw new ArgumentNullException("projectManager");
            }

            _catalogManager = catalogManager;
            _projectManager = projectManager;

            AvailableMeasureUnits = new ObservableCollection<string>();
            LoadAvailableMeasureUnits();

            // Must be assigned before LoadPreferences runs, because the ProjectDataPath setter
            // that LoadPreferences triggers reads _preferences.ProjectDataPath.
            _preferences = App.Kernel.Get<Preferences>();
            LoadPreferences(_preferences);

            ProjectDataPathVisibility = Visibility.Collapsed;
        }

        public ObservableCollection<string> AvailableMeasureUnits
        {
            get { return _availableMeasureUnits; }

            set
            {
                _availableMeasureUnits = value;
                RaisePropertyChanged(() => AvailableMeasureUnits);
            }
        }

        public ICommand GetProjectDataPathCommand
        {
            get { return _getProjectDataPathCommand
                ?? (_getProjectDataPathCommand = new RelayCommand(GetProjectDataPathButtonClicked));
            }
        }

        public MeasureUnit MeasureUnit
        {
            get { return _measureUnit; }

            set
            {
                _measureUnit = value;
                // Saves on every assignment, including the one LoadPreferences makes during
                // construction, so opening the page also rewrites the preferences file.
                SavePreferences();
                RaisePropertyChanged(() => MeasureUnit);
            }
        }

        public string ProjectDataPath
        {
            get { return _projectDataPath; }

            set
            {
                _projectDataPath = value;

                if (_projectDataPath != _preferences.ProjectDataPath)
                    ProjectDataPathChanged = true;

                RaisePropertyChanged(() => ProjectDataPath);
            }
        }

        public Visibility ProjectDataPathVisibility
        {
            get { return _projectDataPathVisibility; }
            set
            {
                _projectDataPathVisibility = value;
                RaisePropertyChanged(() => ProjectDataPathVisibility);
            }
        }

        public ICommand SaveProjectDataPathCommand
        {
            get { return _saveProjectDataPathCommand
                ?? (_saveProjectDataPathCommand = new RelayCommand(SaveProjectDataPathButtonClicked, CanSaveProjectDataPath));
            }
        }

        public ICommand ShowProjectDataPathCommand
        {
            get { return _showProjectDataPathCommand
                ?? (_showProjectDataPathCommand = new RelayCommand(ShowProjectDataPathButtonClicked));
            }
        }

        public override bool CanNavigateAway()
        {
            return true;
        }

        public void SaveProjectDataPathPreferences()
        {
            string oldPath = _preferences.ProjectDataPath;

            // Keeps the current override so the finally block can restore it after the wait
            // cursor, whether the copy succeeds or throws.
            var cursor = Mouse.OverrideCursor;
            Mouse.OverrideCursor = Cursors.Wait;
            
            try
            {
                if (!Directory.Exists(ProjectDataPath))
                    Directory.CreateDirectory(ProjectDataPath);

                // Copies into the new folder without overwriting. Files that already exist there
                // or fail to copy are logged and skipped inside CopyDirectory, so only errors
                // outside the per-file copy reach the catch below. The old folder is left in
                // place.
                CopyDirectory(oldPath, ProjectDataPath, true);

                 _preferences.ProjectDataPath = ProjectDataPath;

                var xmlSerializer = new XmlSerializer<Preferences>();
                _preferences.Serialize(xmlSerializer, Locations.PreferencesPath);

                ProjectDataPathChanged = false;
                // The managers' paths are read from Locations only after DesktopProjects is
                // assigned. The notification goes out last, so recipients see the updated
                // locations.
                Locations.DesktopProjects = ProjectDataPath;

                _catalogManager.CatalogPath = Locations.ActiveCatalogsDirectory;
                _projectManager.ProjectPath = Locations.ActiveProjectDirectory;

                Messenger.Default.Send(new NotificationMessage(Notifications.UpdateLocation));
            }
            catch(Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);

                MessageBox.Show("An error occurred while changing the project data path.");
                // Reverts both copies of the path; files already copied to the new folder stay
                // there.
                ProjectDataPath = oldPath;
                _preferences.ProjectDataPath = oldPath;
            }
            finally
            {
                Mouse.OverrideCursor = cursor;
            }
        }

        /// <summary>
        /// Recursively mirrors a folder tree. For source S holding file a and subfolder B with file
        /// b, and destination D, it produces D\a and D\B\b. With copySubDirs false, only the
        /// top-level files are copied.
        /// </summary>
        private static void CopyDirectory(string sourceDirName, string destDirName, bool copySubDirs)
        {
            var dir = new DirectoryInfo(sourceDirName);
            DirectoryInfo[] dirs = dir.GetDirectories();

            if (!dir.Exists)
            {
                throw new DirectoryNotFoundException("Source directory does not exist or could not be found: " + sourceDirName);
            }

            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }

            FileInfo[] files = dir.GetFiles();
            foreach (FileInfo file in files)
            {
                string target = Path.Combine(destDirName, file.Name);

                try
                {
                    // With overwrite set to false, an existing target file throws. The error is
                    // logged, so one failed file does not stop the rest.
                    file.CopyTo(target, false);
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(string.Format("Failed to save file: {0}", file.FullName), ex);
                }
            }

            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    CopyDirectory(subdir.FullName, temppath, true);
                }
            }
        }

        private bool CanSaveProjectDataPath()
        {
            return ProjectDataPathChanged;
        }

        private void GetProjectDataPathButtonClicked()
        {
            var folderBrowserDialog = new System.Windows.Forms.FolderBrowserDialog();

            // Cancel leaves the path untouched; OK goes through the setter, which can enable the
            // save command.
            if (folderBrowserDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) return;
            ProjectDataPath = folderBrowserDialog.SelectedPath;
        }

        private void LoadAvailableMeasureUnits()
        {
            // Clearing first keeps the list at exactly these two entries if this runs again.
            AvailableMeasureUnits.Clear();
            AvailableMeasureUnits.Add("Feet");
            AvailableMeasureUnits.Add("Meters");
        }

        private void LoadPreferences(Preferences preferences)
        {
            MeasureUnit = preferences.MeasureUnit;

            // A missing path is defaulted into the preferences object itself, so the setter's
            // comparison below sees equal values and the save command starts disabled.
            if (string.IsNullOrEmpty(preferences.ProjectDataPath))
            {
                preferences.ProjectDataPath = Locations.ActiveProjectDirectory;
            }

            ProjectDataPath = preferences.ProjectDataPath;
        }

        private void SavePreferences()
        {
            Preferences preferences = App.Kernel.Get<Preferences>();
            preferences.MeasureUnit = MeasureUnit;

            var xmlSerializer = new XmlSerializer<Preferences>();
            preferences.Serialize(xmlSerializer, Locations.PreferencesPath);
        }

        private void SaveProjectDataPathButtonClicked()
        {
            SaveProjectDataPathPreferences();
        }

        private void ShowProjectDataPathButtonClicked()
        {
            // The constructor starts it collapsed, and nothing here collapses it again.
            ProjectDataPathVisibility = Visibility.Visible;
        }
    }
}
