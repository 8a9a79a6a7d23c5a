/*
 * Drives the main menu: it opens the new project, open project and settings dialogs, and then the
 * map for the chosen project. The constructor loads preferences from disk into the injected
 * Preferences and GPS connection objects. CreateProject and OpenProject both end in LoadMapScreen.
 * That method loads the project from its info, rejects versions that differ from the SQL CE
 * storage version, warns about outdated catalogs and shows the map modally. It always unloads the
 * project and catalog once the map closes or loading fails.
 */
using System;
using System.IO;
using ESRI.ArcGIS.Mobile.Gps;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;
using SELVEREN.MvvmLight.CF.Extra;
using SELVEREN.MvvmLight.CF.Extra.Binding;
using Ninject;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class MainMenuViewModel : BindingFormViewModel
    {
        readonly CatalogManager _catalogManager;
        readonly SerialPortGpsConnection _gpsConnection;
        readonly Preferences _preferences;
        readonly ProjectManager _projectManager;
        readonly IUserPrompter _prompter;

        ICommand _newProjectCommand;
        ICommand _openProjectCommand;
        ICommand _showSettingsCommand;

        public MainMenuViewModel(IUserPrompter prompter, ProjectManager projectManager, CatalogManager catalogManager, Preferences preferences, 
            SerialPortGpsConnection gpsConnection)
        {
            if (prompter == null)
                throw new ArgumentNullException("prompter");
            if (projectManager == null)
                throw new ArgumentNullException("projectManager");
            if (catalogManager == null)
                throw new ArgumentNullException("catalogManager");
            if (preferences == null)
                throw new ArgumentNullException("preferences");

            _prompter = prompter;
            _projectManager = projectManager;
            _catalogManager = catalogManager;
            _preferences = preferences;
            _gpsConnection = gpsConnection;

            // Runs during construction, so the preferences file is read or created as soon as the
            // view model is resolved.
            LoadPreferences();
        }

        /// <summary>
        /// Each command is made on first access, and the same instance is returned after that.
        /// </summary>
        public ICommand CreateProjectCommand
        {
            get { return _newProjectCommand ?? (_newProjectCommand = new RelayCommand(CreateProject)); }
        }

        public ICommand OpenProjectCommand
        {
            get { return _openProjectCommand ?? (_openProjectCommand = new RelayCommand(OpenProject)); }
        }

        public ICommand ShowSettingsCommand
        {
            get { return _showSettingsCommand ?? (_showSettingsCommand = new RelayCommand(ShowSettings)); }
        }

        void CreateProject()
        {
            using (var cursor = GetWaitCursor())
            {
                // The wait cursor covers building the dialog and its view model, and is turned off
                // before the modal dialog shows.
                cursor.Enable();
                using (var form = new NewProjectForm {Owner = ParentForm, ViewModel = ViewModelLocator.NewProject})
                {
                    cursor.Disable();
                    form.ShowDialog();
                }

                // The map opens only when the dialog leaves a current project loaded.
                if (_projectManager.CurrentProject != null)
                {
                    int usable = _catalogManager.UsableCatalogs.Count;
                    int existing = _catalogManager.ExistingCatalogs.Count;

                    if (usable != existing)
                    {
                        // For example, 5 existing catalogs with 3 usable gives a report of 2 not
                        // updated.
                        int needsUpdate = existing - usable;
                        _prompter.ShowOkPrompt(string.Format("{0} of the catalogs are not updated and will not show in the {1} browser. " +
                            "Update the catalogs in the desktop catalog management section to use them.", needsUpdate, SELVEREN.Aspect.Properties.Resources.MapObjectIdentifierLower),
                            SELVEREN.Aspect.Properties.Resources.ProductName);
                    }

                    // The info is read before unloading because it is reached through the current
                    // project. LoadMapScreen then loads the project afresh from that info.
                    ProjectInfo info = _projectManager.CurrentProject.Storage.GetProjectInfo();
                    _projectManager.UnloadCurrentProject();
                    LoadMapScreen(info, _projectManager, _catalogManager, ParentForm, _prompter);
                }
            }
        }

        /// <summary>
        /// Helper method used by MainMenu and the Recent Screen to show the map
        /// </summary>
        /// <param name="projectInfo">Project to open</param>
        /// <param name="projectManager">Current project</param>
        /// <param name="catalogManager">Current catalog</param>
        /// <param name="parent">Parent view</param>
        public static void LoadMapScreen(ProjectInfo projectInfo, ProjectManager projectManager, CatalogManager catalogManager, BindingForm parent, IUserPrompter prompter)
        {
            if (projectInfo == null)
                throw new ArgumentNullException("projectInfo");

            try
            {
                using (var cursor = parent.GetWaitCursor())
                {
                    cursor.Enable();
                    // The project is loaded into the manager before its version is checked, so the
                    // early returns below still rely on the finally block to unload it.
                    var container = ProjectFactory.GetProject(projectInfo, StorageEngine.SqlCe);
                    projectManager.LoadProject(container);

                    // Ensure the opened project uses the same version as the current version of 
                    // Aspect; otherwise, end with an error
                    ProjectVersionInfo ver = container.GetProjectVersionInfo();
                    // Only equal versions pass. An older project must be upgraded on the desktop
                    // and a newer one needs a newer app; either case returns after the prompt.
                    if (ver.ProjectVersion < SqlCeProjectStorage.CurrentVersion)
                    {
                        cursor.Disable();
                        prompter.ShowOkPrompt("The project needs to be updated on the desktop before it can be opened.", string.Empty);
                        return;
                    }
                    if (ver.ProjectVersion > SqlCeProjectStorage.CurrentVersion)
                    {
                        cursor.Disable();
                        prompter.ShowOkPrompt("The project is not compatible with this version of " + SELVEREN.Aspect.Properties.Resources.ProductName +
                            ". Update " + SELVEREN.Aspect.Properties.Resources.ProductName + " to the newest version to be able to open this project.", string.Empty);
                        return;
                    }

                    int usable = catalogManager.UsableCatalogs.Count;
                    int existing = catalogManager.ExistingCatalogs.Count;

                    if (usable != existing)
                    {
                        // The cursor is dropped while the warning is up, and restored before the
                        // map form is built.
                        cursor.Disable();
                        var needsUpdate = existing - usable;
                        // With 5 existing and 3 usable catalogs, this reads "2 of the 5 existing"
                        // catalogs.
                        prompter.ShowOkPrompt(string.Format("{0} of the {1} existing {2} catalogs are not updated and will not show in the {2} browser. " +
                            "Update the {2} catalogs in the {2} catalog management section on the desktop to use them.", needsUpdate, existing, SELVEREN.Aspect.Properties.Resources.MapObjectIdentifierLower), 
                            SELVEREN.Aspect.Properties.Resources.ProductName);
                        cursor.Enable();
                    }

                    // Both the form and the controller are disposed when the modal map dialog
                    // closes, before the finally block unloads the project.
                    using (var form = new MapViewForm {Owner = parent})
                    using (var controller = new MapViewController(form.Map, Runner.NinjectKernel.Get<LicenseProvider<AspectLicense>>()))
                    {
                        // create and launch the map?
                        controller.View = form;
                        cursor.Disable();
                        form.ShowDialog();
                    }
                }
            }
            catch (DatabaseException ex)
            {
                // Database and disposed-object errors are shown and logged. Any other exception
                // propagates to the caller after the finally block runs.
                prompter.ShowOkPrompt(ex.Message, SELVEREN.Aspect.Properties.Resources.ProductName);
                ErrorLogger.Error(ex.Message, ex);
            }
            catch (ObjectDisposedException ex)
            {
                // Assume this is due to the project directory being deleted because all projects have been deleted.
                prompter.ShowOkPrompt("An error occurred causing the project to close." , SELVEREN.Aspect.Properties.Resources.ProductName);
                ErrorLogger.Error(ex.Message, ex);
            }
            finally
            {
                // Each unload has its own try, so a failure unloading the project still lets the
                // catalog unload. Errors here are only logged.
                try
                {
                    projectManager.UnloadCurrentProject();
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }

                try
                {
                    catalogManager.UnloadCurrentCatalog();
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
            }
        }

        void LoadPreferences()
        {
            try
            {
                Preferences p;
                var serializer = new XmlSerializer<Preferences>();
                // When the file is missing, its directory is created and the defaults are written
                // so later runs read them back. An existing file is sanitized before it is
                // deserialized.
                if (!File.Exists(Locations.PreferencesPath))
                {
                    if (!Directory.Exists(Path.GetDirectoryName(Locations.PreferencesPath)))
                        Directory.CreateDirectory(Path.GetDirectoryName(Locations.PreferencesPath));

                    p = Preferences.Default;
                    p.Serialize(serializer, Locations.PreferencesPath);
                }
                else
                {
                    Preferences.Sanitize(Locations.PreferencesPath);
                    p = serializer.Deserialize(Locations.PreferencesPath);
                }

                // Values are copied onto the injected instance rather than replacing it, so every
                // object holding that instance sees them.
                _preferences.GeometryCollectionSettings = p.GeometryCollectionSettings;
                _preferences.GpsConnectionSettings = p.GpsConnectionSettings;
                _preferences.MeasureUnit = p.MeasureUnit;

                // The GPS connection takes its port and baud rate from the settings just loaded.
                _gpsConnection.BaudRate = _preferences.GpsConnectionSettings.BaudRate;
                _gpsConnection.PortName = _preferences.GpsConnectionSettings.PortName;
            }
            catch (Exception ex)
            {
                // Any failure is logged and swallowed, leaving the preferences and GPS connection
                // as they were at the step that failed.
                ErrorLogger.Error(ex.Message, ex);
            }
        }

        public void OpenProject()
        {
            ProjectInfo selected = null;

            using(var cursor = GetWaitCursor())
            {
                cursor.Enable();

                using (var form = new OpenProjectForm {Owner = ParentForm})
                {
                    // The view model is kept in a local so the selection is read from the same
                    // instance the dialog used. The locator returns a new instance on each access.
                    OpenProjectViewModel vm = ViewModelLocator.OpenProject;

                    form.ViewModel = vm;
                    cursor.Disable();
                    form.ShowDialog();
                    selected = vm.SelectedProjectInfo;
                }
            }

            // The map opens only after the wait cursor is disposed, and no selection means nothing
            // is opened.
            if (selected != null)
            {
                LoadMapScreen(selected, _projectManager, _catalogManager, ParentForm, _prompter);
            }
        }

        void ShowSettings()
        {
            using(var cursor = GetWaitCursor())
            {
                cursor.Enable();

                using (var form = new SettingsForm {Owner = ParentForm})
                {
                    // Same pattern as the other dialogs: the cursor is off before the modal
                    // settings dialog shows, and the form is disposed afterwards.
                    form.ViewModel = ViewModelLocator.Settings;
                    cursor.Disable();
                    form.ShowDialog();
                }
            }
        }
    }
}
