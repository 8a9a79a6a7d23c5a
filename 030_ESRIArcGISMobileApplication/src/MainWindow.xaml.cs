/*
 * Runs the main window of a WPF project editor for mobile map projects. It owns the document
 * editor, the startup page and one lazily built RelayCommand per menu action for XAML to bind.
 * Opening, creating and closing a project first pass through SavePrompt, so unsaved edits are
 * saved, discarded or the action is cancelled. Each of these then sets
 * m_documentEditor.SelectedProject, m_projectPackage and IsProjectValid together before
 * ShowContent swaps the visible page. Saving goes through a local package controller built from a
 * file path, while download, upload and add-layer actions use cached online controllers chosen by
 * a numeric id in GetOnlineProjectController. A security failure shows a login or token dialog and
 * retries; other failures are logged and reported, and persisted state such as history,
 * credentials and folders lives in Custom.Default, which is defaulted at start and saved on close.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.IO.Packaging;
using System.Xml.Linq;
using ESRI.ArcGIS.Mobile.Client;
using ESRI.ArcGIS.Mobile.Client.Controls;
using ESRI.ArcGIS.Mobile.ClientManager;
using ESRI.ArcGIS.Mobile.ClientManager.Controls;
using ESRI.ArcGIS.Mobile.ClientManager.Extensions;
using ESRI.ArcGIS.Mobile.ClientManager.Models;
using ESRI.ArcGIS.Mobile.ClientManager.Models.MapLayerModels;
using ESRI.ArcGIS.Mobile.ClientManager.Properties;
using Custom = ESRI.ArcGIS.Mobile.ClientManager.Properties.Custom;
using AppResources = ESRI.ArcGIS.Mobile.ClientManager.Properties.Resources;
using WinForms = System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile.Application
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window, INotifyPropertyChanged, WinForms.IWin32Window
    {
        #region Member variables
        /// <summary>
        /// Dependency property so XAML can bind to it; its default of false holds until a project
        /// is opened or created and something sets it explicitly.
        /// </summary>
        public static readonly DependencyProperty IsProjectValidProperty = DependencyProperty.Register("IsProjectValid", typeof(bool), typeof(MainWindow), new UIPropertyMetadata(false));

        /// <summary>
        /// Page shown when no project is in the editor: at window load, after Close, and when
        /// opening a project fails.
        /// </summary>
        private ESRI.ArcGIS.Mobile.ClientManager.Controls.StartupPage m_startupPage;

        /// <summary>
        /// Backing fields for the command properties below; each is built on the first read of its
        /// property and then reused, so every binding sees the same instance.
        /// </summary>
        private RelayCommand m_exitCommand;
        private RelayCommand m_openProjectCommand;
        private RelayCommand m_createProjectCommand;
        private RelayCommand m_saveProjectCommand;
        private RelayCommand m_saveasProjectCommand;
        private RelayCommand m_closeProjectCommand;
        private RelayCommand m_aboutCommand;
        private RelayCommand m_settingCommand;
        private RelayCommand m_gpssettingCommand;
        private RelayCommand m_helpCommand;
        private RelayCommand m_repairCommand;
        /// <summary>
        /// Static, so one command instance is shared by every MainWindow, built by whichever window
        /// first reads OpenRecentDocument.
        /// </summary>
        private static RelayCommand m_recentDocument;
        private RelayCommand m_projectPropertiesCommand;
        private RelayCommand m_downloadCommand;
        private RelayCommand m_uploadCommand;
        private RelayCommand m_packageDataCommand;
        private RelayCommand m_deletepackageDataCommand;
        private RelayCommand m_projectExtentCommand;
        private RelayCommand m_clearprojectExtentCommand;
        private RelayCommand _validateProjectCommmand;
        private RelayCommand _extractTilePackageCommand;
        private RelayCommand _showprojectExtent;

        /// <summary>
        /// Holds the single current project in SelectedProject; a null SelectedProject means no
        /// project is open, which most CanExecute checks below test before enabling.
        /// </summary>
        private ESRI.ArcGIS.Mobile.ClientManager.Controls.ProjectDocumentEditor m_documentEditor;
        /// <summary>
        /// Controller that reads and writes the current project file; it is null for a new project
        /// or for a source CreatePackageController does not handle, and a null value sends Save
        /// through Save As.
        /// </summary>
        private IProjectPackageController m_projectPackage;
        /// <summary>
        /// Path passed on the command line; it is acted on once, in Window_ContentRendered, after
        /// the window has been drawn.
        /// </summary>
        private string m_commandLineFile;
        /// <summary>
        /// Full path of default.amp under the common application data folder; set in
        /// InitializeProject before CheckForTemplate and CreateCommandExecute read it.
        /// </summary>
        private string m_templateFilePath;
        /// <summary>
        /// History entry of the project last opened; its IsSelected flag is cleared before another
        /// project is opened, created or the current one closed, so only one entry stays flagged.
        /// </summary>
        private ESRI.ArcGIS.Mobile.ClientManager.Models.ProjectDataSource m_lastOpenedDatasource;

        /// <summary>
        /// Cached controllers handed out by GetOnlineProjectController for ids 1, 2 and 4 and,
        /// below, id 3; setting one to null makes the next request build a fresh controller from
        /// the current settings.
        /// </summary>
        private ArcGISOnlineProjectPackage _arcgisOnlineProjectController;
        private ArcGISOnlineProjectPackage _arcgisOnlinePortalProjectController;
        private ArcGISOnlineProjectPackage _arcgisOnlinePortalFeatureServiceController;
        private WebProjectPackage _arcgisServerProjectController;
        /// <summary>
        /// Result of ExtensionsController.CreateExtensions; false makes Window_ContentRendered show
        /// a warning once the window is on screen.
        /// </summary>
        private bool extensionsSuccess;
        #endregion

        #region Constructor
        public MainWindow()
        {
            InitializeComponent();
            // InitializeProject must follow InitializeComponent and run before any command is
            // used, since it creates m_documentEditor, which the command handlers read.
            InitializeProject();

            // Only this constructor subscribes to setting changes, so the cached-controller resets
            // in Default_PropertyChanged happen only when the window was built without a package
            // file.
            Custom.Default.PropertyChanged += Default_PropertyChanged;
        }


        //Reset the project controller when the project properties change.
        void Default_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // A change of portal credential or URL drops only the feature-service controller (id
            // 4); the portal project controller (id 2) is dropped in CustomSettingsSaving instead.
            if (string.Compare(e.PropertyName, "ArcGISOnlinePortalCredential") == 0 ||
                string.Compare(e.PropertyName, "ArcGISOnlinePortalUrl") == 0)
            {                
                _arcgisOnlinePortalFeatureServiceController = null;
            }
            // A new ArcGIS Online project credential drops the id 1 controller so the next
            // download or upload builds one with the new credential.
            if (string.Compare(e.PropertyName, "ArcGISOnlineProjectCredential") == 0)
            {
                _arcgisOnlineProjectController = null;
            }
        }

        /// <summary>
        /// Command-line entry: does the same setup, stores the file path, and leaves opening the
        /// file to the first render.
        /// </summary>
        public MainWindow(string packageFile)
        {
            InitializeComponent();
            InitializeProject();

            //Holds command Line params
            m_commandLineFile = packageFile;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Determines if the project is valid based on resolved datasources
        /// </summary>
        public bool IsProjectValid
        {
            get
            {
                return (bool)GetValue(IsProjectValidProperty);
            }
            // Internal setter; callers follow each assignment with
            // RaisePropertyChanged("IsProjectValid") so INotifyPropertyChanged listeners also see
            // the new value.
            internal set
            {
                SetValue(IsProjectValidProperty, value);
            }
        }

        /// <summary>
        /// Gets the command to Open a project
        /// </summary>
        public RelayCommand OpenProject
        {
            get
            {
                // The command parameter is ignored; the open dialog supplies the file.
                if (m_openProjectCommand == null)
                {
                    m_openProjectCommand = new RelayCommand((param) => OpenCommandExecute());
                }
                return m_openProjectCommand;
            }
        }

        /// <summary>
        /// Gets the command to open recent document.
        /// </summary>
        public RelayCommand OpenRecentDocument
        {
            get
            {
                if (m_recentDocument == null)
                {
                    // Passes the bound parameter through; OpenRecentDocumentCommandExecute expects
                    // a ProjectDataSource and does nothing for any other value.
                    m_recentDocument = new RelayCommand((param) => OpenRecentDocumentCommandExecute(param));
                }
                return m_recentDocument;
            }
        }

        public RelayCommand Help
        {
            get
            {
                if (m_helpCommand == null)
                {
                    m_helpCommand = new RelayCommand((param) => HelpCommandExecute());
                }
                return m_helpCommand;
            }
        }

        /// <summary>
        /// The command to perform project download.
        /// </summary>
        public RelayCommand DownloadProject
        {
            get
            {
                if (m_downloadCommand == null)
                {
                    // The parameter is a controller id, 1 to 3, parsed from its string form in
                    // DownloadProjectCommandExecute.
                    m_downloadCommand = new RelayCommand((param) => DownloadProjectCommandExecute(param));
                }
                return m_downloadCommand;
            }
        }

        public RelayCommand UploadProject
        {
            get
            {
                if (m_uploadCommand == null)
                {
                    // Enabled only while a package controller exists, that is after the project
                    // was opened from or saved to a file.
                    m_uploadCommand = new RelayCommand((param) => UploadProjectCommandExecute(param), (param) => UploadProjectCommandCanExecute());
                }
                return m_uploadCommand;
            }
        }

        /// <summary>
        /// Gets the command to repair data sources.
        /// </summary>
        public RelayCommand RepairDataSources
        {
            get
            {
                if (m_repairCommand == null)
                {
                    // The CanExecute delegate runs ValidateDataSources on every requery, so the
                    // command is enabled only while that call returns at least one layer model.
                    m_repairCommand = new RelayCommand((param) => RepairDataSourcesCommandExecute(param), (param) => RepairDataSourcesCommandCanExecute());
                }
                return m_repairCommand;
            }
        }

        /// <summary>
        /// Gets the command to Create a project
        /// </summary>
        public RelayCommand CreateProject
        {
            get
            {
                if (m_createProjectCommand == null)
                {
                    // The parameter may be the path of an existing .amp file to start from;
                    // anything else falls back to the default template.
                    m_createProjectCommand = new RelayCommand((param) => CreateCommandExecute(param));
                }
                return m_createProjectCommand;
            }
        }

        /// <summary>
        /// Gets the command to Save a project
        /// </summary>
        public RelayCommand SaveProject
        {
            get
            {
                if (m_saveProjectCommand == null)
                {
                    // Enabled while a project is selected and its status is anything other than
                    // Open.
                    m_saveProjectCommand = new RelayCommand((param) => SaveCommandExecute(), (param) => SaveCommandCanExecute());
                }
                return m_saveProjectCommand;
            }
        }


        public RelayCommand ProjectProperties
        {
            get
            {
                if (m_projectPropertiesCommand == null)
                {
                    // Always opens the properties dialog as not forced.
                    m_projectPropertiesCommand = new RelayCommand((param) => ProjectPropertiesCommandExecute(false),
                                                                  (param) => ProjectPropertiesCommandCanExecute());
                }
                return m_projectPropertiesCommand;
            }
        }

        /// <summary>
        /// Gets the command to Save as a project
        /// </summary>
        public RelayCommand SaveAsProject
        {
            get
            {
                if (m_saveasProjectCommand == null)
                {
                    m_saveasProjectCommand = new RelayCommand((param) => SaveAsCommandExecute(), (param) => SaveAsCommandCanExecute());
                }
                return m_saveasProjectCommand;
            }
        }

        /// <summary>
        /// Gets the command to Set project Extent
        /// </summary>
        public RelayCommand SetProjectExtent
        {
            get
            {
                if (m_projectExtentCommand == null)
                {
                    // The parameter, 0 or 1, chooses how the extent is computed; the command is
                    // enabled only while the project has no area of interest.
                    m_projectExtentCommand = new RelayCommand((param) => SetProjectExtentCommandExecute(param), (param) => SetProjectExtentCommandCanExecute());
                }
                return m_projectExtentCommand;
            }
        }

        /// <summary>
        /// Gets the command to Show project Extent
        /// </summary>
        public RelayCommand ShowProjectExtent
        {
            get
            {
                if (_showprojectExtent == null)
                {
                    // Reuses the Clear command's CanExecute, so it is enabled only while the
                    // project has at least one area of interest.
                    _showprojectExtent = new RelayCommand((param) => ShowProjectExtentCommandExecute(), (param) => ClearProjectExtentCommandCanExecute());
                }
                return _showprojectExtent;
            }
        }

        /// <summary>
        /// Gets the command to Clear project Extent
        /// </summary>
        public RelayCommand ClearProjectExtent
        {
            get
            {
                if (m_clearprojectExtentCommand == null)
                {
                    // Enabled only while at least one area of interest exists, which is also what
                    // it removes.
                    m_clearprojectExtentCommand = new RelayCommand((param) => ClearProjectExtentCommandExecute(), (param) => ClearProjectExtentCommandCanExecute());
                }
                return m_clearprojectExtentCommand;
            }
        }

        /// <summary>
        /// Gets the command to close a project
        /// </summary>
        public RelayCommand CloseProject
        {
            get
            {
                if (m_closeProjectCommand == null)
                {
                    // Enabled only while a project is selected in the editor.
                    m_closeProjectCommand = new RelayCommand((param) => CloseCommandExecute(), (param) => CloseCommandCanExecute());
                }
                return m_closeProjectCommand;
            }
        }

        public RelayCommand GpsSettings
        {
            get
            {
                if (m_gpssettingCommand == null)
                {
                    // Also disabled when the application extensions, cast to IGPSSettingMenu,
                    // report DisableGpsSettings.
                    m_gpssettingCommand = new RelayCommand((param) => GpsSettingCommandExecute(), (param) => GpsSettingCommandCanExecute());
                }
                return m_gpssettingCommand;
            }
        }

        public RelayCommand Settings
        {
            get
            {
                if (m_settingCommand == null)
                {
                    // No CanExecute delegate, so settings are always available, with or without a
                    // project.
                    m_settingCommand = new RelayCommand((param) => SettingCommandExecute());
                }
                return m_settingCommand;
            }
        }

        /// <summary>
        /// Gets the command to display about MPC dialog
        /// </summary>
        public RelayCommand About
        {
            get
            {
                if (m_aboutCommand == null)
                {
                    m_aboutCommand = new RelayCommand((param) => AboutCommandExecute());
                }
                return m_aboutCommand;
            }
        }


        /// <summary>
        /// Gets the command to Exit the application
        /// </summary>
        public RelayCommand Exit
        {
            get
            {
                if (m_exitCommand == null)
                {
                    m_exitCommand = new RelayCommand((param) => ExitCommandExecute());
                }
                return m_exitCommand;
            }
        }

        /// <summary>
        /// Gets the command to package the project data
        /// </summary>
        public RelayCommand PackageData
        {
            get
            {
                if (m_packageDataCommand == null)
                {
                    // Enabled only under the conditions in PackageDataCanExecute: layers, an area
                    // of interest, no existing cache, and a feature service or online layer.
                    m_packageDataCommand = new RelayCommand((param) => PackageDataCommandExecute(), (param) => PackageDataCanExecute());
                }
                return m_packageDataCommand;
            }
        }

        /// <summary>
        /// Delete the packaged data caches
        /// </summary>
        public RelayCommand DeletePackageData
        {
            get
            {
                if (m_deletepackageDataCommand == null)
                {
                    // Enabled only while the selected project reports its data as pre-cached.
                    m_deletepackageDataCommand = new RelayCommand((param) => DeletePackageDataCommandExecute(), (param) => DeletePackageDataCanExecute());
                }
                return m_deletepackageDataCommand;
            }
        }

        /// <summary>
        /// Validate the project in current project editor
        /// </summary>
        public RelayCommand ValidateProject
        {
            get
            {
                if (_validateProjectCommmand == null)
                {
                    // No CanExecute delegate; the handler itself does nothing when no project is
                    // selected.
                    _validateProjectCommmand = new RelayCommand((param) => ValidateProjectCommandExecute());
                }
                return _validateProjectCommmand;
            }
        }

        /// <summary>
        /// Extract the tile package to the local file system and adds as basemap to the current project
        /// </summary>
        public RelayCommand ExtractTilePackage
        {
            get
            {
                if (_extractTilePackageCommand == null)
                {
                    // Always enabled; extraction works without a project, and the tile layer is
                    // only offered for adding when a project is open.
                    _extractTilePackageCommand = new RelayCommand((param) => ExtractTilePackageCommandExecute());
                }
                return _extractTilePackageCommand;
            }
        }

        /// <summary>
        /// Gets or sets whether the AreaOfInterest is visible.
        /// </summary>
        public bool IsProjectExtentVisible
        {
            get
            {
                // With no editor or project the value reads false, so any control bound to it
                // shows unchecked.
                if (m_documentEditor == null || m_documentEditor.SelectedProject == null)
                {
                    return false;
                }
                return m_documentEditor.SelectedProject.ShowAreaOfInterest;
            }
            set
            {
                // Setting the value with no project does nothing and raises no change
                // notification.
                if (m_documentEditor == null || m_documentEditor.SelectedProject == null)
                {
                    return;
                }
                // set 'show layer aoi' property
                m_documentEditor.SelectedProject.ShowAreaOfInterest = value;
                // Raised here and after extent commands change the areas of interest, so bindings
                // re-read the value.
                RaisePropertyChanged("IsProjectExtentVisible");
            }
        }
        #endregion
        #region Event Handlers

        #region Events

        // for data binding
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        private void HelpCommandExecute()
        {
            // Help is looked up relative to the parent of the executable's folder; for an
            // executable in <root>\Bin the fallback page is <root>\Help\UserGuides\index.html.
            string helpPath = @"UserGuides\index.html";

            //Windows Installation
            Assembly exeAssembly = Assembly.GetExecutingAssembly();
            // Directory.GetParent moves one level up from the folder holding the executing
            // assembly.
            string appPath = Directory.GetParent(Path.GetDirectoryName(exeAssembly.Location)).FullName;
            string intallationPath = Path.Combine(appPath, "Help");
            string defHelpFile = Path.Combine(intallationPath, helpPath);

            // check the current UI Culture subfolder under the 'Help' folder.
            string cultureSubDirPath = Utility.GetCultureSubDirectoryPath(intallationPath);
            // Left empty when no culture folder is found, so File.Exists returns false and the
            // default page is tried.
            string cultureHelpFile = string.Empty;
            if (cultureSubDirPath != null)
            {
                cultureHelpFile = Path.Combine(cultureSubDirPath, helpPath);
            }

            // The page in the folder returned by Utility.GetCultureSubDirectoryPath wins; if
            // neither it nor the default page exists, nothing happens and no message is shown.
            if (File.Exists(cultureHelpFile))
            {
                // Process.Start on an .html path opens it with whatever program the shell
                // associates with that file type.
                Process.Start(cultureHelpFile);
            }
            else
            {
                if (File.Exists(defHelpFile))
                {
                    Process.Start(defHelpFile);
                }
            }
        }

        private void OpenRecentDocumentCommandExecute(object state)
        {
            // Any parameter that is not a ProjectDataSource is ignored without a message.
            ProjectDataSource source = state as ProjectDataSource;

            if (source == null)
                return;

            // Cancel at the save prompt keeps the current project open and unchanged.
            if (!SavePrompt())
                return;

            // Cleared so no controller of the previous project lingers; OpenProjectFile builds the
            // new one from the chosen source.
            m_projectPackage = null;
            OpenProjectFile(source);
        }

        /// <summary>
        /// Initializes the data for the project editor.
        /// </summary>
        private void InitializeProject()
        {
            // first time the defaults are selected to allow location of files to be set
            string documentLocation = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "ArcGIS Mobile");
            // Default documents folder is "ArcGIS Mobile" under the user's Personal folder,
            // created if missing so it can serve as the default UserDirectory.
            if (!Directory.Exists(documentLocation))
            {
                Directory.CreateDirectory(documentLocation);
            }

            // default user directory
            if (string.IsNullOrEmpty(Custom.Default.UserDirectory))
            {
                // Only an empty setting is filled, so a folder the user picked earlier survives
                // restarts.
                Custom.Default.UserDirectory = documentLocation;
            }

            // Each persisted collection and credential gets an empty default, so later code such
            // as the DocumentHistory queries in OpenProjectFile and AddtoHistory can enumerate
            // them without null checks.
            if (Custom.Default.ServerHistory == null)
            {
                Custom.Default.ServerHistory = new ProjectDataSourceCollection();
            }

            if (Custom.Default.DocumentHistory == null)
            {
                Custom.Default.DocumentHistory = new ProjectDataSourceCollection();
            }

            if (Custom.Default.ContentServerHistory == null)
            {
                Custom.Default.ContentServerHistory = new ProjectDataSourceCollection();
            }

            if (Custom.Default.ProjectHistory == null)
            {
                Custom.Default.ProjectHistory = new ProjectHistoryCollection();
            }

            if (Custom.Default.ProjectServerCredential == null)
            {
                Custom.Default.ProjectServerCredential = new UserCredentials();
            }

            if (Custom.Default.ArcGISOnlineProjectCredential == null)
            {
                Custom.Default.ArcGISOnlineProjectCredential = new UserCredentials();
            }

            if (Custom.Default.ArcGISOnlinePortalCredential == null)
            {
                // The portal credential starts with UseLoggedInNetworkCredential set to false; the
                // other credentials keep the UserCredentials defaults.
                Custom.Default.ArcGISOnlinePortalCredential = new UserCredentials() { UseLoggedInNetworkCredential = false };
            }

            if (Custom.Default.ArcGISOnlineServicesCredential == null)
            {
                Custom.Default.ArcGISOnlineServicesCredential = new UserCredentials();
            }

            if (Custom.Default.ArcGISServicesCredential == null)
            {
                Custom.Default.ArcGISServicesCredential = new UserCredentials();
            }

            // At least one basemap location is kept; ExtractTilePackageCommandExecute uses entry 0
            // as its default destination. An empty collection is replaced as well as a null one.
            if (Custom.Default.BasemapLocations == null || Custom.Default.BasemapLocations.Count <= 0)
            {
                Custom.Default.BasemapLocations = new System.Collections.Specialized.StringCollection();
                Custom.Default.BasemapLocations.Add(Environment.GetFolderPath(Environment.SpecialFolder.Personal));
            }

            if (Custom.Default.DocumentHistory == null)
            {
                Custom.Default.DocumentHistory = new ProjectDataSourceCollection();
            }

            // Built here so it exists before Window_Loaded shows it; next the template path is
            // set, extensions are created, and CheckForTemplate writes the template if it is
            // missing.
            m_startupPage = new ESRI.ArcGIS.Mobile.ClientManager.Controls.StartupPage();

            // The template file getting loaded always should be preset in the below path
            m_templateFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Path.Combine(@"ESRI\MobileProjectCenter\Templates\", "default.amp")); ;
            // Create the Extensions
            extensionsSuccess = ExtensionsController.CreateExtensions();

            //Create a new templae when the Layouts folder is Deleted from the AppData.Roaming 
            CheckForTemplate();
            // Create the Document Editor
            m_documentEditor = new ProjectDocumentEditor();
            // The editor's Add Layers and Project Properties actions route back into this window;
            // Add Layers passes an index string that AddlayersCommandCommandExecute parses.
            m_documentEditor.AddLayers = new RelayCommand((param) => AddlayersCommandCommandExecute(param));
            m_documentEditor.ProjectProperties = new RelayCommand((param) => ProjectPropertiesCommandExecute(false));

            //EventLogSource
            Utility.CreateEventLogSource();
            // Saving settings resets the cached ArcGIS Online and portal project controllers, so
            // they are rebuilt with the saved values.
            Custom.Default.SettingsSaving += CustomSettingsSaving;
        }

        /// <summary>
        /// Create  a new Template if there is no project.  template file.This method will 
        /// execute when the Application has been launched for the first time 
        /// </summary>
        private void CheckForTemplate()
        {
            // The template is written only when the file is missing; an existing file is left as
            // it is, so edits made to it persist.
            if (!File.Exists(m_templateFilePath))
            {
                // The folder is created first because StreamWriter cannot create missing
                // directories.
                if (!Directory.Exists(Path.GetDirectoryName(m_templateFilePath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(m_templateFilePath));
                }
                // The embedded template is read from the assembly that defines ProjectDocument,
                // not from this application's assembly.
                Assembly callingAssembly = Assembly.GetAssembly(typeof(ProjectDocument));
                using (StreamWriter sw = new StreamWriter(m_templateFilePath))
                {
                    // The whole resource is read as text and written in one call; StreamWriter
                    // creates the file at m_templateFilePath.
                    using (TextReader tr = new StreamReader(callingAssembly.GetManifestResourceStream(@"ESRI.ArcGIS.Mobile.ClientManager.Templates.MPC.default.amp")))
                    {
                        sw.Write(tr.ReadToEnd());
                    }
                }
            }
        }

        /// <summary>
        /// Called when the Open command is executed.
        /// </summary>
        private void OpenCommandExecute()
        {
            // Single-file dialog for .amp projects; the file and path must exist, and browsing
            // starts in UserDirectory.
            WinForms.OpenFileDialog openFileDialog = new WinForms.OpenFileDialog();
            openFileDialog.Title = AppResources.App_OpenProjectTitle;
            openFileDialog.Filter = Utility.ProjectNameDescription + "|*.amp";
            openFileDialog.CheckFileExists = true;
            openFileDialog.CheckPathExists = true;
            openFileDialog.Multiselect = false;
            openFileDialog.InitialDirectory = Custom.Default.UserDirectory;
            // Passing this as owner works because the window implements WinForms IWin32Window
            // through its Handle property.
            if (openFileDialog.ShowDialog(this) == WinForms.DialogResult.OK)
            {
                // OpenProjectFile builds the controller from the history entry after its save
                // prompt, so the current project is saved to its own file.
                OpenProjectFile(new FileDataSource { ResourceLocation = openFileDialog.FileName, Name = Path.GetFileNameWithoutExtension(openFileDialog.FileName) });
            }
        }

        /// <summary>
        /// Opens specified project file.
        /// </summary>
        /// <param name="projectDataSource">The project datasource to be opened.</param>
        private void OpenProjectFile(ProjectDataSource projectDataSource)
        {
            // Cancel at the save prompt leaves the current project, the selection flag and the
            // controller unchanged.
            if (!SavePrompt())
            {
                return;
            }
            // The previous history entry loses its selected flag before the new one is chosen.
            if (m_lastOpenedDatasource != null)
            {
                m_lastOpenedDatasource.IsSelected = false;
            }
            // Modify the current one if its already opened 
            // Though the documents could be opened from archived source, its the source that we store in the history ,
            // which points to the project document and is unique
            // If the selected document is located in the history then let the index be same 
            var dataSourceInHistory = Custom.Default.DocumentHistory
                .Where(datasource => projectDataSource.ResourceLocation != null && datasource.ResourceLocation.ToLower() == projectDataSource.ResourceLocation.ToLower()).FirstOrDefault();

            // History is matched on ResourceLocation ignoring case, so "...\ROADS.amp" and
            // "...\roads.amp" reuse the same entry and keep its position; a source with a null
            // location never matches and is passed to AddtoHistory, which skips empty locations.
            if(dataSourceInHistory==null)
            {
                dataSourceInHistory = projectDataSource;
                AddtoHistory(dataSourceInHistory);
            }
            
            // Set the Newly opened document as the last opened 
            m_lastOpenedDatasource = dataSourceInHistory;
            // The flag goes on the history entry when one matched, otherwise on the source passed
            // in.
            if (m_lastOpenedDatasource != null)
            {
                m_lastOpenedDatasource.IsSelected = true;
            }

            // The project is cleared and marked invalid before opening, so a failed open shows no
            // stale project; CreatePackageController then returns a LocalProjectPackage only for a
            // FileDataSource, and for any other source OpenProjectEditor falls back to the startup
            // page.
            m_documentEditor.SelectedProject = null;
            IsProjectValid = false;
            RaisePropertyChanged("IsProjectValid");
            // Set the Package on the basis of source.
            m_projectPackage = CreatePackageController(dataSourceInHistory);
            // Open the Document Editor bu Retriving the Document
            OpenProjectEditor(dataSourceInHistory);
        }

        /// <summary>
        /// Called when the Close command is executed.
        /// </summary>
        private void CloseCommandExecute()
        {
            // Cancel at the save prompt keeps the project open.
            if (!SavePrompt())
            {
                return;
            }
            if (m_lastOpenedDatasource != null)
            {
                m_lastOpenedDatasource.IsSelected = false;
            }
            // Clearing SelectedProject disables every command whose CanExecute needs a project.
            m_documentEditor.SelectedProject = null;
            IsProjectValid = false;
            RaisePropertyChanged("IsProjectValid");
            RaisePropertyChanged("IsProjectArcGISOnline");
            // Back to the start page; ShowContent sets the header's IsProjectOpen to false because
            // the element is not the editor.
            ShowContent(m_startupPage);
        }

        /// <summary>
        /// Called when the Close command can execute status is required.
        /// </summary>
        private bool CloseCommandCanExecute()
        {
            // Enabled only when the editor exists and holds a project.
            if (m_documentEditor == null)
            {
                return false;
            }
            ProjectDocument project = m_documentEditor.SelectedProject;
            if (project != null)
            {
                return true;

            }
            return false;
        }

        /// <summary>
        /// Called when the Create command is executed.
        /// </summary>
        private void CreateCommandExecute(object state)
        {
            // Cancel at the save prompt aborts creation before anything changes.
            if (!SavePrompt())
            {
                return;
            }
            try
            {
                // The busy indicator is cleared on success and in the catch block, which rethrows,
                // so a failure never leaves it shown.
                Throbber.Instance.SetBusy();
                // Create a new project
                var projectfile = string.Empty;
                if (m_lastOpenedDatasource != null)
                {
                    m_lastOpenedDatasource.IsSelected = false;
                }
                
                // A non-string parameter becomes null through the as cast; null, empty or a path
                // to a missing file all fall back to the default template.
                if ((string.IsNullOrEmpty(state as String) || !File.Exists(state as String)))
                {
                    projectfile = m_templateFilePath;
                    // The template is written again if it was deleted after startup.
                    if (!File.Exists(projectfile))
                    {
                        CheckForTemplate();
                    }
                }
                else
                {
                    projectfile = state as String;
                }
                
                // set the package to null for now.
                m_projectPackage = null;

                // set the project.
                m_documentEditor.SelectedProject = ProjectDocument.CreateNewProject(File.ReadAllText(projectfile));
                // A new project has no package controller, so its first Save goes through
                // SaveAsCommandExecute; the project is marked valid without running validation.
                IsProjectValid = true;
                RaisePropertyChanged("IsProjectValid");
                Throbber.Instance.SetNotBusy();
                // show the project editor.
                ShowContent(m_documentEditor);
            }
            catch
            {
                Throbber.Instance.SetNotBusy();
                throw;
            }
        }

        /// <summary>
        /// Called when the Save command is executed.
        /// </summary>
        private void SaveCommandExecute()
        {
            // Get Project Document
            ProjectDocument document = m_documentEditor.SelectedProject;
            // New or controller-less projects go to Save As, which asks for a title and location;
            // otherwise the stored-settings prompt and validation must both pass before the file
            // is overwritten.
            if (document.Status == EditStatus.NewProject || m_projectPackage == null)
            {
                SaveAsCommandExecute();
            }
            else
            {
                // save off the xaml
                if (CanDeleteProjectSettings(true) && ContinueOnExtensionsErrors())
                {
                    SaveDocument();
                }
            }
        }

        /// <summary>
        /// Removes files left beside the project by earlier use, ProjectSettings.json, its .backup
        /// copy and &lt;Name&gt;.WorkList.xml; for a project at ...\Roads\Roads.amp named Roads
        /// these are looked up in ...\Roads.
        /// </summary>
        private bool CanDeleteProjectSettings(bool prompt)
        {
            string projectPath = Path.GetDirectoryName(m_projectPackage.DataSource.ResourceLocation);
            string settingPath = Path.Combine(projectPath, "ProjectSettings.json");
            string backupSettingFile = settingPath + ".backup";
            string worklistFilePath = Path.Combine(projectPath, m_documentEditor.SelectedProject.Name + ".WorkList.xml");
            // With prompt true the user may answer No, which returns false and deletes nothing;
            // with prompt false the files are removed without asking.
            if (File.Exists(settingPath) || File.Exists(backupSettingFile) || File.Exists(worklistFilePath))
            {
                if (prompt)
                {
                    MessageBoxResult result = MessageBox.Show(this, AppResources.Project_Used_Message, AppResources.MainWindow_SaveDialog, MessageBoxButton.YesNo, MessageBoxImage.Question);
                    if (result == MessageBoxResult.No)
                    {
                        return false;
                    }
                }

                // Each file is checked and deleted on its own, since any subset of the three may
                // exist.
                if (File.Exists(settingPath))
                {
                    File.Delete(settingPath);
                }
                if (File.Exists(backupSettingFile))
                {
                    File.Delete(backupSettingFile);
                }
                if (File.Exists(worklistFilePath))
                {
                    File.Delete(worklistFilePath);
                }
            }

            // True both after deletion and when none of the files existed.
            return true;
        }

        private bool ContinueOnExtensionsErrors()
        {
            //If there are any errors from the ValidateProject method,
            //prompt the user to determine if they want to continue
            if (!m_documentEditor.SelectedProject.ValidateProject())
            {
                // ValidateProject returned false, so its ValidationResult entries are scanned for
                // a blocking code.
                foreach (KeyValuePair<string, ValidationMessage> msg in m_documentEditor.SelectedProject.ValidationResult)
                {
                    // A single message with code 1053 stops the save with the feature service
                    // packaging error and offers no way to continue.
                    if (msg.Value.Code == 1053)
                    {
                        MessageBox.Show(this,
                        AppResources.FeatureService_Packaging_Error,
                         AppResources.FeatureService_Packaging_Caption, MessageBoxButton.OK, MessageBoxImage.Error);
                        return false;
                    }
                }
                // Any other failed validation asks Yes/No; Yes lets the save go on despite the
                // errors.
                var result = MessageBox.Show(this, AppResources.Message_SomeErrors, AppResources.WarningCaption, MessageBoxButton.YesNo, MessageBoxImage.Question);
                return (result == MessageBoxResult.Yes);
            }
            // A project that validates passes without any prompt.
            return true;
        }


        /// <summary>
        /// Called when the Save command can execute status is required.
        /// </summary>
        private bool SaveCommandCanExecute()
        {
            if (m_documentEditor == null)
            {
                return false;
            }
            ProjectDocument document = m_documentEditor.SelectedProject;
            // Any status other than Open counts as unsaved work; SavePrompt and
            // UploadProjectCommandExecute use the same test to decide whether to ask about saving.
            if (document != null && document.Status != EditStatus.Open)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Called when the SaveAs command is executed.
        /// </summary>
        private bool SaveAsCommandExecute()
        {
            try
            {
                ProjectDocument document = m_documentEditor.SelectedProject;
                // Returns false when no project is selected, when validation is declined, or when
                // the properties dialog is cancelled.
                if (document != null)
                {
                    if (!ContinueOnExtensionsErrors())
                        return false;
                    // Snapshot taken before the dialog, since the dialog edits document.ItemInfo
                    // in place; every cancel or "No" below restores this snapshot.
                    PackageItemInfo currentItemInfo = document.ItemInfo.Clone() as PackageItemInfo;

                    // OK means the user confirmed a title, which then names both the project
                    // folder and the file.
                    bool? result = new ProjectPropertiesWindow(document.ItemInfo) { Owner = this }.ShowDialog();
                    if (result.HasValue && result.Value)
                    {
                        //set project directory for mpc-mp projects
                        var projectDir = Path.Combine(Custom.Default.UserDirectory, document.ItemInfo.Title);
                        // Only when the current project already exists as a file are its folders
                        // carried over; saving "Roads" as "Roads2" copies each subfolder beside
                        // Roads.amp into UserDirectory\Roads2.
                        if (m_projectPackage != null && m_projectPackage.DataSource != null && !string.IsNullOrEmpty(m_projectPackage.DataSource.ResourceLocation) && File.Exists(m_projectPackage.DataSource.ResourceLocation))
                        {
                            // Directory.GetDirectories returns only the immediate subfolders; each
                            // is handed to Utility.CopyDirectory below.
                            var allFolders = Directory.GetDirectories(Path.GetDirectoryName(m_projectPackage.DataSource.ResourceLocation));
                            // A missing target folder is created; an existing one means another
                            // project with this title would be overwritten.
                            if (!Directory.Exists(projectDir))
                            {
                                Directory.CreateDirectory(projectDir);
                            }
                            else
                            {
                                // Declining the overwrite restores the item info snapshot and
                                // abandons the save.
                                var messageResult = MessageBox.Show(this, string.Format(AppResources.Project_Overwrite_Message, document.ItemInfo.Title), AppResources.SaveCaption, MessageBoxButton.YesNo, MessageBoxImage.Question);
                                if (messageResult == MessageBoxResult.No)
                                {
                                    m_documentEditor.SelectedProject.ItemInfo = currentItemInfo;
                                    return false;
                                }
                                // Points the controller at the target file first, so
                                // CanDeleteProjectSettings(false) removes the settings and work
                                // list files in the target folder without asking; the work list
                                // name comes from the current project's Name.
                                SetProjectController(Path.Combine(Custom.Default.UserDirectory, document.ItemInfo.Title + Path.GetExtension("*.amp")));
                                CanDeleteProjectSettings(false);
                            }

                            // Each subfolder keeps its own name under the new project folder.
                            foreach (var folder in allFolders)
                            {
                                var workingPath = folder;
                                var source = new DirectoryInfo(folder);
                                var destination = Path.Combine(projectDir, source.Name);
                                Utility.CopyDirectory(new DirectoryInfo(workingPath), new DirectoryInfo(destination));

                            }
                        }
                        else if (document.Status == EditStatus.NewProject && Directory.Exists(projectDir))
                        {
                            // A new project with no file still needs confirmation when a folder
                            // with its title already exists.
                            var msgResult = MessageBox.Show(this, string.Format(AppResources.Project_Overwrite_Message, document.ItemInfo.Title), AppResources.SaveCaption, MessageBoxButton.YesNo, MessageBoxImage.Question);
                            if (msgResult == MessageBoxResult.No)
                            {
                                m_documentEditor.SelectedProject.ItemInfo = currentItemInfo;
                                return false;
                            }
                        }
                        // intialize a new package controller
                        var projectFile = Path.Combine(Custom.Default.UserDirectory, document.ItemInfo.Title + Path.GetExtension("*.amp"));
                        // SetProjectController turns UserDirectory\Title.amp into
                        // UserDirectory\Title\Title.amp, and SavePackage writes it; its result is
                        // the result of Save As.
                        SetProjectController(projectFile);
                        return SavePackage();
                    }
                    else
                    {
                        // Dialog cancelled: the item info edits are undone.
                        m_documentEditor.SelectedProject.ItemInfo = currentItemInfo;
                    }
                }
                // Reached when no project is selected or the properties dialog was not confirmed.
                return false;
            }
            catch (ArgumentException)
            {
                // ArgumentException, such as one raised by path methods for a title with
                // characters not allowed in paths, is reported as an invalid project name.
                Throbber.Instance.SetNotBusy();
                MessageBox.Show(this, AppResources.InvalidProjectname, AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
        }

        /// <summary>
        /// Builds a local controller whose file sits in a folder of the same name; for
        /// ...\Docs\Roads.amp the folder "Roads" is added, giving ...\Docs\Roads\Roads.amp.
        /// </summary>
        private void SetProjectController(string fileName)
        {
            // intialize a new package controller
            // Also create a folder with the given name and all project contents will in this folder
            var projectName = Path.GetFileNameWithoutExtension(fileName);
            var path = Path.GetDirectoryName(fileName);
            // The folder check ignores case and compares with the extension stripped, so
            // ...\Docs\roads\Roads.amp is kept as it is instead of gaining another "Roads" level.
            if (string.Compare(Path.GetFileNameWithoutExtension(path), projectName, true) != 0)
            {
                path = Path.Combine(path, projectName);
            }



            // The controller always gets a FileDataSource named after the file, without its
            // extension.
            m_projectPackage = new LocalProjectPackage(new FileDataSource { ResourceLocation = Path.Combine(path, Path.GetFileName(fileName)), Name = projectName });
        }

        /// <summary>
        /// Performs the actual save
        /// </summary>
        /// <returns></returns>
        private bool SavePackage()
        {
            try
            {
                // The busy indicator is cleared on success and at the start of each catch block.
                Throbber.Instance.SetBusy();
                // Writes the whole project through the controller with maximum package
                // compression.
                m_projectPackage.Save(m_documentEditor.SelectedProject, CompressionOption.Maximum);
                // The title reflects the item info title, which Save As may have just changed.
                UpdateTitle();
                Throbber.Instance.SetNotBusy();
            }
            catch (JsonException ex)
            {
                Throbber.Instance.SetNotBusy();
                // A web service security error shows the login dialog; accepting calls
                // SaveDocument, which runs SavePackage again with the new credential, so each
                // accepted login gives one more attempt, while cancelling returns false.
                if (Utility.CheckForWebServiceSecurity(ex))
                {
                    if (ShowLoginWindow(m_projectPackage))
                    {
                        SaveDocument();
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (Utility.CheckForTokenSecurity(ex))
                {
                    // A token security error follows the same path with the token dialog.
                    if (ShowTokenWindow(m_projectPackage))
                    {
                        SaveDocument();
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // Other JSON failures report a save error naming the data source and write the
                    // exception to the event log.
                    MessageBox.Show(this, string.Format(AppResources.SaveError, m_projectPackage.DataSource.Name), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    Utility.LogEvent(ex, EventLogEntryType.Error);
                    return false;
                }
            }
            catch (WebException webEx)
            {
                Throbber.Instance.SetNotBusy();
                // Web failures get the same login-or-token handling as JSON failures.
                if (Utility.CheckForWebServiceSecurity(webEx))
                {
                    if (ShowLoginWindow(m_projectPackage))
                    {
                        SaveDocument();
                    }
                    else
                    {
                        return false;
                    }
                }
                else if (Utility.CheckForTokenSecurity(webEx))
                {
                    if (ShowTokenWindow(m_projectPackage))
                    {
                        SaveDocument();
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // Other web failures are reported with the data source name and logged.
                    MessageBox.Show(this, string.Format(AppResources.SaveError, m_projectPackage.DataSource.Name), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    Utility.LogEvent(webEx, EventLogEntryType.Error);
                    return false;
                }
            }
            catch (ArgumentException)
            {
                // An invalid project name is reported without logging.
                Throbber.Instance.SetNotBusy();
                MessageBox.Show(this, AppResources.InvalidProjectname, AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            catch (Exception e)
            {
                // Any other exception is logged and reported, and the save counts as failed.
                Throbber.Instance.SetNotBusy();
                MessageBox.Show(this, string.Format(AppResources.SaveError, m_projectPackage.DataSource.Name), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                Utility.LogEvent(e, EventLogEntryType.Error);
                return false;
            }
            // Reached after a save, including one that ran through a credential retry; the file
            // moves to the top of the recent documents.
            AddtoHistory(m_projectPackage.DataSource);
            return true;
        }


        private bool ShowLoginWindow(IProjectPackageController packageController)
        {
            // The dialog gets a clone, or a blank credential, so cancelling leaves the
            // controller's credential untouched; OK replaces it with the dialog's credentials.
            LoginWindow loginWindow = new LoginWindow(packageController.UserCredential != null ? packageController.UserCredential.Clone() : new UserCredentials());
            loginWindow.Owner = this;
            bool? result = loginWindow.ShowDialog();
            if (result.HasValue && result.Value)
            {
                packageController.UserCredential = loginWindow.loginControl.Credentials;
                return true;
            }
            return false;
        }

        private bool ShowTokenWindow(IProjectPackageController packageController)
        {
            // Same as the login dialog but for token credentials; a cancel returns false and
            // callers stop retrying.
            TokenCredentialWindow tokenWindow = new TokenCredentialWindow(packageController.UserCredential != null ? packageController.UserCredential.Clone() : new UserCredentials());
            tokenWindow.Owner = this;
            bool? result = tokenWindow.ShowDialog();
            if (result.HasValue && result.Value)
            {
                packageController.UserCredential = tokenWindow.loginControl.Credentials;                
                return true;
            }
            return false;
        }

        private bool ShowLoginWindow(IOnlineProjectController packageController)
        {
            // Same behaviour for online project controllers, which are a separate interface from
            // local package controllers.
            LoginWindow loginWindow = new LoginWindow(packageController.UserCredential != null ? packageController.UserCredential.Clone() : new UserCredentials());
            loginWindow.Owner = this;
            bool? result = loginWindow.ShowDialog();
            if (result.HasValue && result.Value)
            {
                packageController.UserCredential = loginWindow.loginControl.Credentials;
                return true;
            }
            return false;
        }

        private bool ShowTokenWindow(IOnlineProjectController packageController)
        {
            // Token dialog for online project controllers; OK stores the new credentials on the
            // controller for the retried call.
            TokenCredentialWindow tokenWindow = new TokenCredentialWindow(packageController.UserCredential != null ? packageController.UserCredential.Clone() : new UserCredentials());
            tokenWindow.Owner = this;
            bool? result = tokenWindow.ShowDialog();
            if (result.HasValue && result.Value)
            {
                packageController.UserCredential = tokenWindow.loginControl.Credentials;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Called when the SaveAs command can execute status is required.
        /// </summary>
        private bool SaveAsCommandCanExecute()
        {
            // Enabled whenever a project is selected, including one with no unsaved changes.
            ProjectDocument document = m_documentEditor.SelectedProject;
            if (document != null)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Called when the Settings command is executed.
        /// </summary>
        private void SettingCommandExecute()
        {
            new SettingsWindow() { Owner = this }.ShowDialog();
        }

        /// <summary>
        /// Called when the GpsSettings command is executed.
        /// </summary>
        private void GpsSettingCommandExecute()
        {
            // The GPS settings dialog works on the current project; CanExecute ensures one is
            // selected.
            new GpsCollectionSettings(m_documentEditor.SelectedProject) { Owner = this }.ShowDialog();
        }
        private bool GpsSettingCommandCanExecute()
        {
            // The cast assumes ApplicationExtensions.Instance implements IGPSSettingMenu.
            if (m_documentEditor == null || m_documentEditor.SelectedProject == null || ((IGPSSettingMenu)ApplicationExtensions.Instance).DisableGpsSettings == true)
                return false;
            return true;
        }


        /// <summary>
        /// Called when the About command is executed.
        /// </summary>
        private void AboutCommandExecute()
        {
            new AboutWindow() { Owner = this }.ShowDialog();
        }

        /// <summary>
        /// Called when the Exit command is executed.
        /// </summary>
        private void ExitCommandExecute()
        {
            Close();
        }


        private void RepairDataSourcesCommandExecute(object state)
        {
            // repair data sources.
            if (m_documentEditor.SelectedProject == null)
            {
                return;
            }

            RepairWindow window = new RepairWindow();
            window.ProjectDocument = m_documentEditor.SelectedProject;
            // The parameter may name one layer model to repair; any other value becomes null
            // through the as cast.
            window.SelectedMapDataSource = state as MapLayerModel;
            // The handler clears the busy indicator once the dialog is drawn; it is removed after
            // the dialog closes so the window does not keep it.
            window.ContentRendered += OnContentRendered;

            window.Owner = this;
            window.ShowDialog();
            // Brings the main window back to the front after the modal dialog closes.
            this.Activate();
            window.ContentRendered -= OnContentRendered;
        }

        private bool RepairDataSourcesCommandCanExecute()
        {
            if (m_documentEditor == null || m_documentEditor.SelectedProject == null)
            {
                return false;
            }

            // Runs on every CanExecute requery, so its cost is paid each time WPF re-evaluates
            // commands.
            IList<MapLayerModel> models = m_documentEditor.SelectedProject.ValidateDataSources();
            if (models.Count > 0)
            {
                return true;
            }
            return false;
        }

        private void AddlayersCommandCommandExecute(object param)
        {
            if (m_documentEditor.SelectedProject == null)
            {
                return;
            }

            // The parameter must be a string of digits; it selects both the layer type and the
            // online controller.
            int index = Int32.Parse(param as string);

            // The busy indicator stays on until the dialog is drawn, where OnContentRendered
            // clears it, or until the early return below.
            Throbber.Instance.SetBusy();

            // determine the model type
            MapLayerModelType modelType = MapLayerModelType.WebTask;
            // Index mapping: 0 gives FeatureService, 1 LocalTask, 4 ArcGISOnline, and any other
            // index, such as 2 or 3, keeps WebTask.
            if (index == 0)
            {
                modelType = MapLayerModelType.FeatureService;
            }
            else if (index == 4)
            {
                modelType = MapLayerModelType.ArcGISOnline;
            }
            else if (index == 1)
            {
                modelType = MapLayerModelType.LocalTask;
            }

            // The same index picks the controller: 1 to 4 get their cached controllers, 0 gets
            // null; for 4 a missing portal URL opens the portal settings dialog.
            IOnlineProjectController controller = GetOnlineProjectController(index);
            // Only index 4 needs a controller; null there means the portal URL was not supplied,
            // so the dialog is not shown.
            if (index == 4 && controller == null)
            {
                    Throbber.Instance.SetNotBusy();
                return;
            }

            // The third argument is true only for index 3.
            AddMapLayersWindow window = new AddMapLayersWindow(m_documentEditor.SelectedProject, modelType, index == 3, controller);

            window.Owner = this;
            window.ContentRendered += OnContentRendered;
            window.ShowDialog();

            window.ContentRendered -= OnContentRendered;
        }

        private bool SavePrompt()
        {
            // Operator precedence makes this "unsaved changes, or a selected project whose status
            // is NewProject"; otherwise no question is asked.
            if (SaveCommandCanExecute() || m_documentEditor.SelectedProject != null && m_documentEditor.SelectedProject.Status == EditStatus.NewProject)
            {
                MessageBoxResult result = MessageBox.Show(this, AppResources.MainWindow_SaveDialog, AppResources.MainWindow_SaveChanges, MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
                switch (result)
                {
                    // Yes saves, and validation must pass first or the caller's action is
                    // cancelled.
                    case MessageBoxResult.Yes:
                        // Save the current project
                        if (!ContinueOnExtensionsErrors())
                            return false;
                        // New or controller-less projects need Save As; cancelling it cancels the
                        // caller's action too.
                        if (m_documentEditor.SelectedProject != null && (m_documentEditor.SelectedProject.Status == EditStatus.NewProject || m_projectPackage == null))
                        {
                            if (!SaveAsCommandExecute())
                            {
                                return false;
                            }
                        }
                        else
                        {
                            // An existing file is saved in place after the stored-settings prompt.
                            if (CanDeleteProjectSettings(true))
                            {
                                SaveDocument();
                            }
                        }
                        break;
                    // No discards: the project is closed with Close(true).
                    case MessageBoxResult.No:
                        {
                                // The finally block clears the busy indicator even if closing
                                // throws.
                                Throbber.Instance.SetBusy();
                                try
                                {
                            m_documentEditor.SelectedProject.Close(true);
                        }
                                finally
                                {
                                    Throbber.Instance.SetNotBusy();
                                }
                        }
                        break;
                    // Cancel returns false, and every caller then leaves the current project as it
                    // was.
                    case MessageBoxResult.Cancel:
                        return false;
                }
            }

            // Whatever was answered, a project still open here is closed with Close(false) before
            // the caller goes on to open, create or shut down.
            if (m_documentEditor.SelectedProject != null && m_documentEditor.SelectedProject.IsOpen)
            {
                Throbber.Instance.SetBusy();
                try
                {
                    m_documentEditor.SelectedProject.Close(false);
                }
                finally
                {
                    Throbber.Instance.SetNotBusy();
                }
            }

            // True means the caller may go ahead and replace or close the project.
            return true;
        }

        private void SaveDocument()
        {
            // Save the documents state.
            ProjectDocument document = m_documentEditor.SelectedProject;
            // Saving is skipped when no project is selected; SavePackage shows its own messages.
            if (document != null)
            {
                SavePackage();
            }
        }

        /// <summary>
        /// Called when the Window is loaded.
        /// </summary>
        private void Window_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            // Display the start up page when Mobile project center is loaded.
            ShowContent(m_startupPage);
        }

        private IProjectPackageController CreatePackageController(ProjectDataSource dataSource)
        {
            // An exact type check: only a FileDataSource itself gets a local controller, so a
            // subclass of it or any other source gets null.
            if (dataSource.GetType() == typeof(FileDataSource))
            {
                return new LocalProjectPackage(dataSource as FileDataSource);
            }
            return null;
        }

        /// <summary>
        /// Opens the project editor.
        /// </summary>
        /// <param name="source">The project data source.</param>
        private void OpenProjectEditor(ProjectDataSource source)
        {
            // With no controller there is nothing to read, so the startup page is shown instead.
            if (m_projectPackage != null)
            {
                try
                {
                    Throbber.Instance.SetBusy();
                    // Opens and loads the project through the controller; every failure below
                    // clears the editor so no half-loaded project remains.
                    m_documentEditor.SelectedProject = m_projectPackage.Open();
                    // The validation result sets IsProjectValid, but the project is shown either
                    // way.
                    IsProjectValid = m_documentEditor.SelectedProject.ValidateProject();
                    RaisePropertyChanged("IsProjectValid");
                    // The extent toggle re-reads ShowAreaOfInterest from the newly loaded project.
                    RaisePropertyChanged("IsProjectExtentVisible");
                    ShowContent(m_documentEditor);
                    Throbber.Instance.SetNotBusy();
                }
                catch (JsonException ex)
                {
                    Throbber.Instance.SetNotBusy();
                    // After a security error an accepted login reopens through a recursive call
                    // with the same data source; cancelling clears the project without changing
                    // the visible page.
                    if (Utility.CheckForWebServiceSecurity(ex))
                    {
                        if (ShowLoginWindow(m_projectPackage))
                        {
                            OpenProjectEditor(m_projectPackage.DataSource);
                            return;
                        }
                        else
                        {
                            m_documentEditor.SelectedProject = null;
                            IsProjectValid = false;
                            RaisePropertyChanged("IsProjectValid");
                            return;
                        }
                    }
                    else if (Utility.CheckForTokenSecurity(ex))
                    {
                        // Token errors follow the same retry, again through a recursive call.
                        if (ShowTokenWindow(m_projectPackage))
                        {
                            OpenProjectEditor(m_projectPackage.DataSource);
                            return;
                        }
                        else
                        {
                            m_documentEditor.SelectedProject = null;
                            IsProjectValid = false;
                            RaisePropertyChanged("IsProjectValid");
                            return;
                        }
                    }
                    else
                    {
                        // if its file not found case then document is removed from history
                        if (Utility.CheckForFileNotFound(ex))
                        {
                            // A file-not-found error removes the entry from the recent documents
                            // before reporting it.
                            if (Custom.Default.DocumentHistory.Contains(source))
                            {
                                Custom.Default.DocumentHistory.Remove(source);
                            }
                            m_documentEditor.SelectedProject = null;
                            IsProjectValid = false;
                            RaisePropertyChanged("IsProjectValid");
                            MessageBox.Show(this, string.Format(AppResources.DocumentNotFoundError, source.Name), AppResources.DocumentNotFoundErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                            ShowContent(m_startupPage);
                            return;
                        }
                        else
                        {
                            // Other JSON errors are logged and reported, but the history entry
                            // stays.
                            Utility.LogEvent(ex, EventLogEntryType.Error);
                            m_documentEditor.SelectedProject = null;
                            IsProjectValid = false;
                            RaisePropertyChanged("IsProjectValid");
                            MessageBox.Show(this, string.Format(AppResources.OpenError, source.Name), AppResources.OpenErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                            ShowContent(m_startupPage);
                            return;
                        }
                    }
                }
                catch (WebException webEx)
                {
                    Throbber.Instance.SetNotBusy();
                    // A security web error gets the login retry; no token check is made for web
                    // exceptions here.
                    if (Utility.CheckForWebServiceSecurity(webEx))
                    {
                        if (ShowLoginWindow(m_projectPackage))
                        {
                            OpenProjectEditor(m_projectPackage.DataSource);
                            return;
                        }
                        else
                        {
                            m_documentEditor.SelectedProject = null;
                            IsProjectValid = false;
                            RaisePropertyChanged("IsProjectValid");
                            return;
                        }
                    }
                    else
                    {
                        // if its not security case then document is removed from history
                        if (Custom.Default.DocumentHistory.Contains(source))
                        {
                            Custom.Default.DocumentHistory.Remove(source);
                        }
                        // A web error that is not about security also drops the entry from
                        // history, then is logged and reported.
                        Utility.LogEvent(webEx, EventLogEntryType.Error);
                        m_documentEditor.SelectedProject = null;
                        IsProjectValid = false;
                        RaisePropertyChanged("IsProjectValid");
                        MessageBox.Show(this, string.Format(AppResources.OpenError, source.Name), AppResources.OpenErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                        ShowContent(m_startupPage);
                        return;
                    }

                }
                catch (FileNotFoundException)
                {
                    // A missing file drops the history entry and reports "document not found"
                    // without logging.
                    Throbber.Instance.SetNotBusy();
                    if (Custom.Default.DocumentHistory.Contains(source))
                    {
                        Custom.Default.DocumentHistory.Remove(source);
                    }
                    m_documentEditor.SelectedProject = null;
                    IsProjectValid = false;
                    RaisePropertyChanged("IsProjectValid");
                    MessageBox.Show(this, string.Format(AppResources.DocumentNotFoundError, source.Name), AppResources.DocumentNotFoundErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    ShowContent(m_startupPage);

                }
                catch (Exception e)
                {
                    // Any other exception drops the history entry, is logged and reported, and
                    // returns to the start page.
                    Throbber.Instance.SetNotBusy();
                    if (Custom.Default.DocumentHistory.Contains(source))
                    {
                        Custom.Default.DocumentHistory.Remove(source);
                    }
                    Utility.LogEvent(e, EventLogEntryType.Error);
                    m_documentEditor.SelectedProject = null;
                    IsProjectValid = false;
                    RaisePropertyChanged("IsProjectValid");
                    MessageBox.Show(this, string.Format(AppResources.OpenError, source.Name), AppResources.OpenErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    ShowContent(m_startupPage);
                }
            }
            else
            {
                ShowContent(m_startupPage);
            }
        }

        private void AddtoHistory(ProjectDataSource source)
        {
            // Sources without a location are never recorded.
            if (string.IsNullOrEmpty(source.ResourceLocation))
            {
                return;
            }

            // Matches ignoring case, like OpenProjectFile, so differently cased paths share one
            // entry.
            ProjectDataSource datasource = Custom.Default.DocumentHistory.Where(datasoruce => datasoruce.ResourceLocation.ToLower() == source.ResourceLocation.ToLower()).FirstOrDefault();

            // if document opened is in recent document list then we remove it and insert it at the start
            if (datasource != null && datasource.ResourceLocation != null)
            {
                // A known entry moves to index 0 as the same object, so its position changes but
                // the count does not.
                Custom.Default.DocumentHistory.Remove(datasource);
                Custom.Default.DocumentHistory.Insert(0, datasource);
            }
            else if (source.ResourceLocation != null)
            {
                // New entries are cloned and inserted at the front, and one entry is dropped from
                // the end when the list exceeds ProjectHistoryCount; with a limit of 5 and 5
                // entries, the insert makes 6 and the oldest is removed.
                Custom.Default.DocumentHistory.Insert(0, source.Clone() as ProjectDataSource);
                if (Custom.Default.DocumentHistory.Count > Custom.Default.ProjectHistoryCount)
                {
                    Custom.Default.DocumentHistory.RemoveAt(Custom.Default.DocumentHistory.Count - 1);
                }
            }
        }

        /// <summary>
        /// Called when the Window is closed.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Cancel at the save prompt keeps the window open; nothing below runs.
            e.Cancel = !SavePrompt();
            if (e.Cancel)
            {
                return;
            }
            //Clear the history
            if (Custom.Default.ClearHistory)
            {
                // With ClearHistory set, all four history lists are emptied before being
                // persisted.
                Custom.Default.ServerHistory.Clear();
                Custom.Default.ContentServerHistory.Clear();
                Custom.Default.ProjectHistory.Clear();
                Custom.Default.DocumentHistory.Clear();
            }
            // Save the application settings.
            Custom.Default.Save();
            // Both settings stores and the local cache resources are saved before the application
            // shuts down.
            Properties.Settings.Default.Save();
            // Save the local cache resources
            ProjectLocalCacheResources.Instance.Save();

            // Shut down the application.
            System.Windows.Application.Current.Shutdown();
        }

        /// <summary>
        /// Called when the Project Properties command can execute status is required.
        /// </summary>
        private bool ProjectPropertiesCommandCanExecute()
        {
            // Enabled only while a project is selected.
            if (m_documentEditor == null || m_documentEditor.SelectedProject == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Called when the Project Properties menu is executed.
        /// </summary>
        private bool ProjectPropertiesCommandExecute(bool forced)
        {
            if (m_documentEditor.SelectedProject == null)
            {
                return false;
            }

            PackageItemInfo projectItemInfo = m_documentEditor.SelectedProject.ItemInfo;
            // Snapshot of the item info; the dialog edits the live object and this restores it on
            // cancel.
            PackageItemInfo cloneItemInfo = projectItemInfo.Clone() as PackageItemInfo;

            // IsNew tells the dialog the project has never been saved; IsForcedToOpen passes the
            // caller's forced flag.
            bool? result = new ProjectPropertiesWindow(projectItemInfo)
            {
                IsForcedToOpen = forced,
                IsNew = (m_documentEditor.SelectedProject.Status == EditStatus.NewProject),
                Owner = this
            }.ShowDialog();
            // Returns whether the user confirmed the dialog.
            if (result.HasValue && result.Value)
            {
                return true;
            }
            m_documentEditor.SelectedProject.ItemInfo = cloneItemInfo;
            return false;
        }

        /// <summary>
        /// Initiates project download process.
        /// </summary>
        /// <param name="param">The download controller id.</param>
        private void DownloadProjectCommandExecute(object param)
        {
            // The parameter must parse to an int; 1 and 2 use the online project window, 3 the
            // server window.
            int controllerId = Int32.Parse(param.ToString());

            Throbber.Instance.SetBusy();

            Window window = null;
            switch (controllerId)
            {
                case 1:
                case 2:
                    window = new ArcGISOnlineProjectsWindow();
                    break;
                case 3:
                    window = new ArcGISServerProjectsWindow();
                    break;
            }

            // A null controller, such as after the portal URL dialog is cancelled for id 2, clears
            // the busy indicator and stops.
            IOnlineProjectController controller = GetOnlineProjectController(controllerId);
            if (controller == null)
            {
                Throbber.Instance.SetNotBusy();
                return;
            }
            ((IOnlineProjects)window).PackageController = controller;

            // The busy indicator set above is cleared once the project list window is drawn.
            window.ContentRendered += OnContentRendered;
            window.Title = AppResources.App_DownloadProjectTitle;
            ((IOnlineProjects)window).IsReadOnly = true;
            window.Owner = this;
            bool? result = window.ShowDialog();
            window.ContentRendered -= OnContentRendered;

            // No item chosen means nothing to download.
            ContentItem item = ((IOnlineProjects)window).SelectedItem;

            if (item == null)
            {
                return;
            }

            // ShowDialog returns true or false once the window closes, so reading Value directly
            // works here.
            if (result.Value)
            {
                IOnlineProjectController packageController = ((IOnlineProjects)window).PackageController;

                // Create the File to save to.
                WinForms.SaveFileDialog saveFileDialog = new WinForms.SaveFileDialog();
                saveFileDialog.Title = AppResources.App_SaveProjectTitle;
                // The suggested name is the item name plus .wmpk; an item "Roads" becomes
                // "Roads.wmpk".
                saveFileDialog.Filter = Utility.ServerQueryTypeName + "|*" + ".wmpk";
                saveFileDialog.CheckPathExists = true;
                saveFileDialog.InitialDirectory = Custom.Default.UserDirectory;
                saveFileDialog.FileName = item.Item + Path.GetExtension("*" + ".wmpk");
                if (saveFileDialog.ShowDialog(this) != WinForms.DialogResult.OK)
                {
                    return;
                }

                // Retry loop: a successful pass breaks at the end, an accepted credential dialog
                // continues to try again, and a cancelled one breaks.
                while (true)
                {
                    try
                    {
                        Throbber.Instance.SetBusy();
                        // Download the item
                        string downloadItemPath = null;
                        // The project folder is named after the chosen file, not its location;
                        // "...\Roads2.wmpk" unpacks into UserDirectory\Roads2 wherever the .wmpk
                        // itself was saved.
                        var destFileName = Path.GetFileNameWithoutExtension(saveFileDialog.FileName);
                        var destProjectPath = Path.Combine(Custom.Default.UserDirectory, destFileName);
                        // If directory is not exist for the given project name then only download the project
                        if (Directory.Exists(destProjectPath))
                        {
                            // Declining the overwrite stops the download, leaving the existing
                            // folder untouched.
                            var msgResult = MessageBox.Show(this, string.Format(AppResources.Project_Overwrite_Message, destFileName), AppResources.SaveCaption, MessageBoxButton.YesNo, MessageBoxImage.Question);
                            if (msgResult == MessageBoxResult.No)
                            {
                                Throbber.Instance.SetNotBusy();
                                break;
                            }
                        }
                        else
                        {
                            Directory.CreateDirectory(destProjectPath);
                        }
                        // The item is written to the chosen file, then unpacked into the project
                        // folder; the path of the unpacked project comes back from
                        // Utility.Decompress.
                        if (packageController.DownloadItem(item.ID, item.ParentFolder, saveFileDialog.FileName))
                        {
                            // Decompress the .zip file
                            downloadItemPath = Utility.Decompress(saveFileDialog.FileName, destProjectPath);
                        }
                        Throbber.Instance.SetNotBusy();

                        // Opens the unpacked project only if a path came back; OpenProjectFile
                        // prompts about the current project first.
                        if (!string.IsNullOrEmpty(downloadItemPath))
                        {
                            FileDataSource source = new FileDataSource() { ResourceLocation = downloadItemPath };
                            OpenProjectFile(source);
                        }
                    }
                    catch (JsonException ex)
                    {
                        Throbber.Instance.SetNotBusy();
                        if (Utility.CheckForWebServiceSecurity(ex))
                        {
                            if (ShowLoginWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        else if (Utility.CheckForTokenSecurity(ex))
                        {
                            if (ShowTokenWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        // Other JSON errors are logged and reported; the loop then ends at the
                        // break below.
                        Utility.LogEvent(ex, EventLogEntryType.Error);
                        MessageBox.Show(this, string.Format(AppResources.OpenError, item.Item), AppResources.OpenErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    catch (WebException webEx)
                    {
                        Throbber.Instance.SetNotBusy();
                        if (Utility.CheckForWebServiceSecurity(webEx))
                        {
                            if (ShowLoginWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        // Non-security web errors are logged and reported; no token check is made
                        // for web exceptions here.
                        Utility.LogEvent(webEx, EventLogEntryType.Error);
                        MessageBox.Show(this, string.Format(AppResources.OpenError, item.Item), AppResources.OpenErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    catch (Exception e)
                    {
                        // Any other error is logged and reported without retrying.
                        Throbber.Instance.SetNotBusy();
                        Utility.LogEvent(e, EventLogEntryType.Error);
                        MessageBox.Show(this, string.Format(AppResources.OpenError, item.Item), AppResources.OpenErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                    break;
                }
            }
        }

        /// <summary>
        /// Event handler for the ContentRendered
        /// </summary>
        private void OnContentRendered(object sender, EventArgs e)
        {
            // Pairs with SetBusy before a dialog opens, so the busy indicator stays until the
            // dialog is actually drawn.
            Throbber.Instance.SetNotBusy();
        }

        /// <summary>
        /// Performs project upload.
        /// </summary>
        /// <param name="param">The upload controller id.</param>
        private void UploadProjectCommandExecute(object param)
        {
            int controllerId = Int32.Parse(param.ToString());
            // Id 0 is ignored; 1 and 2 use the online project window, 3 the server window.
            if (controllerId == 0)
            {
                return;
            }

            // Whether the upload goes ahead; it stays true when there is nothing to save.
            bool continueSave = true;

            // save the project if it is dirty.
            if (SaveCommandCanExecute() || (m_documentEditor.SelectedProject != null && m_documentEditor.SelectedProject.Status == EditStatus.NewProject))
            {
                continueSave = false;
                // Only Yes or No are offered: No leaves continueSave false, so declining to save
                // cancels the upload.
                MessageBoxResult result = MessageBox.Show(this, AppResources.MainWindow_SaveDialog, AppResources.MainWindow_SaveChanges, MessageBoxButton.YesNo, MessageBoxImage.Question);
                if (result == MessageBoxResult.Yes)
                {
                    // New or controller-less projects use Save As; otherwise validation must pass
                    // and SavePackage must succeed.
                    if (m_documentEditor.SelectedProject != null && (m_documentEditor.SelectedProject.Status == EditStatus.NewProject || m_projectPackage == null))
                    {
                        continueSave = SaveAsCommandExecute();
                    }
                    else
                    {
                        continueSave = ContinueOnExtensionsErrors();
                        if (continueSave)
                            continueSave = SavePackage();
                    }
                }
            }

            if (!continueSave)
            {
                return;
            }

            if (controllerId == 2)
            {
                // The portal upload needs a portal URL; the settings dialog is offered, and a URL
                // still empty afterwards stops the upload.
                if (string.IsNullOrEmpty(Custom.Default.ArcGISOnlinePortalUrl))
                {
                    ArcGISPortalSettingWindow window = new ArcGISPortalSettingWindow();
                    window.Owner = this;
                    window.ShowDialog();
                    if (string.IsNullOrEmpty(Custom.Default.ArcGISOnlinePortalUrl))
                    {
                        return;
                    }
                }
            }

            // UploadProjectCommandCanExecute ensures m_projectPackage is set; its file path is
            // what gets uploaded.
            var projectFile = m_projectPackage.DataSource.ResourceLocation;
            var projectName = Path.GetFileNameWithoutExtension(projectFile);

            // The project file must still be on disk, for example not deleted since it was opened.
            if (!File.Exists(projectFile))
            {
                MessageBox.Show(this, string.Format(AppResources.DocumentNotFoundError, projectName), AppResources.DocumentNotFoundErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            Window window2 = null;
            switch (controllerId)
            {
                case 1:
                case 2:
                    window2 = new ArcGISOnlineProjectsWindow();
                    break;
                case 3:
                    window2 = new ArcGISServerProjectsWindow();
                    break;
            }

            // access the created controller class
            ((IOnlineProjects)window2).PackageController = GetOnlineProjectController(controllerId);

            //Temp file for uploading
            var uploadFileName = Path.Combine(Path.GetTempPath(), projectName + Path.GetExtension("*" + ".wmpk"));
            // The item is named after the project file and preselected in the window; its
            // ParentFolder is read after the dialog closes.
            ContentItem item = new ContentItem() { Item = projectName };
            ((IOnlineProjects)window2).SelectedItem = item;

            ((IOnlineProjects)window2).IsReadOnly = true;
            ((IOnlineProjects)window2).IsReadOnly = false;

            window2.ContentRendered += OnContentRendered;
            window2.Title = AppResources.App_UploadProjectTitle;
            window2.Owner = this;
            bool? result2 = window2.ShowDialog();
            window2.ContentRendered -= OnContentRendered;

            // Only a confirmed dialog uploads; on cancel the method goes on to the temporary file
            // cleanup below.
            if (result2.HasValue && result2.Value)
            {
                // Path for the 'iteminfo.xml'
                var itemInfoFilePath = Path.Combine(Path.GetDirectoryName(projectFile), projectName + ".iteminfo.xml");
                // Item metadata is read from <name>.iteminfo.xml beside the project; Roads.amp
                // uses Roads.iteminfo.xml.
                PackageItemInfo packageItemInfo = Utility.GetPackageItemInfo(itemInfoFilePath);

                // The controller is read back from the window, so it is the instance the window
                // used.
                IOnlineProjectController packageController = ((IOnlineProjects)window2).PackageController;

                while (true)
                {
                    try
                    {
                        // Each pass, including a retry after a login, compresses the project again
                        // to the temporary .wmpk in the temp folder.
                        Throbber.Instance.SetBusy();

                        // Compress  to .zip.
                        Utility.Compress(projectFile, uploadFileName, CompressionOption.Maximum);
                        // The response string from UploadItem feeds the sharing step below.
                        var response = packageController.UploadItem(uploadFileName, item.ParentFolder, packageItemInfo);

                        // An empty response counts as failure. The loop ends and the
                        // temporary file is deleted.
                        if (string.IsNullOrEmpty(response))
                        {
                            Throbber.Instance.SetNotBusy();
                            MessageBox.Show(this, string.Format(AppResources.SaveError, projectName), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                            break;
                        }
                        // Only the online project window has sharing settings; when present they
                        // are saved for the uploaded item's folder and the response.
                        if (window2 is ArcGISOnlineProjectsWindow)
                        {
                            if (((ArcGISOnlineProjectsWindow)window2).Sharing != null)
                                ((ArcGISOnlineProjectsWindow)window2).Sharing.Save(item.ParentFolder, response);
                        }
                        Throbber.Instance.SetNotBusy();
                    }
                    catch (JsonException ex)
                    {
                        Throbber.Instance.SetNotBusy();
                        // Security failures get the login or token dialog; an accepted one repeats
                        // the compress and upload.
                        if (Utility.CheckForWebServiceSecurity(ex))
                        {
                            if (ShowLoginWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        else if (Utility.CheckForTokenSecurity(ex))
                        {
                            if (ShowTokenWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        // Other JSON errors are reported and logged, and the method returns here.
                        MessageBox.Show(this, string.Format(AppResources.SaveError, projectName), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                        Utility.LogEvent(ex, EventLogEntryType.Error);
                        return;
                    }
                    catch (WebException webEx)
                    {
                        Throbber.Instance.SetNotBusy();
                        if (Utility.CheckForWebServiceSecurity(webEx))
                        {
                            if (ShowLoginWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        else if (Utility.CheckForTokenSecurity(webEx))
                        {
                            if (ShowTokenWindow(packageController))
                            {
                                continue;
                            }
                            break;
                        }
                        // Non-security web errors are logged and reported, and the method returns.
                        Utility.LogEvent(webEx, EventLogEntryType.Error);
                        MessageBox.Show(this, string.Format(AppResources.SaveError, projectName), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    catch (ArgumentException)
                    {
                        // An invalid project name is reported without logging.
                        Throbber.Instance.SetNotBusy();
                        MessageBox.Show(this, AppResources.InvalidProjectname, AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    catch (Exception e)
                    {
                        // Any other failure is logged and reported, and the method returns.
                        Throbber.Instance.SetNotBusy();
                        Utility.LogEvent(e, EventLogEntryType.Error);
                        MessageBox.Show(this, string.Format(AppResources.SaveError, projectName), AppResources.SaveErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // Success leaves the loop after one pass.
                    break;
                }
            }
            // Remove the temporary upload file
            if (File.Exists(uploadFileName))
            {
                File.Delete(uploadFileName);
            }
        }

        /// <summary>
        /// Called when the Upload command can execute status is required.
        /// </summary>
        private bool UploadProjectCommandCanExecute()
        {
            // Enabled only when a package controller exists, so an unsaved new project cannot be
            // uploaded.
            if (m_documentEditor == null || m_projectPackage == null)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Called when the PackageData command can execute status is required.
        /// </summary>
        private bool PackageDataCanExecute()
        {
            // Requires a project with at least one operational layer, at least one area of
            // interest, and no existing pre-cached data.
            if (m_documentEditor == null || m_documentEditor.SelectedProject == null
                || m_documentEditor.SelectedProject.OperationMapLayerModels.Count < 1
                || m_documentEditor.SelectedProject.AreaOfInterests.Count < 1
                || m_documentEditor.SelectedProject.IsDataPreCached)
            {
                return false;
            }

            // Layers are checked in order and the first decisive one wins: [valid FeatureService,
            // invalid LocalTask] enables the command, while [invalid LocalTask, FeatureService]
            // disables it.
            foreach (var model in m_documentEditor.SelectedProject.OperationMapLayerModels)
            {
                if(!model.IsValid)
                    return false;                
                if (model.SourceType == MapLayerModelType.FeatureService || model.SourceType == MapLayerModelType.ArcGISOnline)
                {
                    return true;
                }                
            }
            return false;
        }

        /// <summary>
        /// Called when the PackageData is executed.
        /// </summary>
        private void PackageDataCommandExecute()
        {
            try
            {
                // The pre-packaging window does its work on the selected project while shown
                // modally.
                PrePackageDataWindow window = new PrePackageDataWindow() { SelectedDocument = m_documentEditor.SelectedProject, Owner = this };
                window.ShowDialog();
            }
            catch
            {
                // Any exception from the window is reported as a pre-cache error naming the
                // project; it is not logged.
                MessageBox.Show(this, string.Format(AppResources.OpenError, m_documentEditor.SelectedProject.Name), AppResources.PreCache_Error, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Called when the DeletePackageData command can execute status is required.
        /// </summary>
        private bool DeletePackageDataCanExecute()
        {
            // Enabled only while a project is selected and reports pre-cached data.
            return m_documentEditor != null && m_documentEditor.SelectedProject != null && m_documentEditor.SelectedProject.IsDataPreCached;
        }

        /// <summary>
        /// Delete the packaged data caches
        /// </summary>
        private void DeletePackageDataCommandExecute()
        {
            foreach (OperationalMapLayerModel model in m_documentEditor.SelectedProject.OperationMapLayerModels)
            {
                // Only feature service and ArcGIS Online layers have caches to drop; other layers
                // are left alone.
                if (model.SourceType == MapLayerModelType.FeatureService || model.SourceType == MapLayerModelType.ArcGISOnline)
                {
                    if (model.HasEdits)
                    {
                        // A layer with edits asks first; No skips that layer and moves on to the
                        // next.
                        MessageBoxResult result = MessageBox.Show(this, string.Format(AppResources.MobileCache_Hasedits, model.Name), AppResources.WarningCaption, MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if (MessageBoxResult.No == result)
                        {
                            continue;
                        }
                    }
                    // Dropping the cache here means setting the layer's CacheStatus to
                    // NotPreCached.
                    model.CacheStatus = CacheStatus.NotPreCached;
                }
            }
        }

        /// <summary>
        /// Called when the SetProjectExtent command is executed.
        /// </summary>        
        private void SetProjectExtentCommandExecute(object state)
        {
            // Existing areas of interest are cleared before the new extent is computed.
            m_documentEditor.SelectedProject.AreaOfInterests.Clear();
            int index = Int32.Parse(state.ToString());

            // 0 calls Utility.SetProjectExtent with false, 1 with true; any other value leaves the
            // project with no area of interest.
            switch (index)
            {
                case 0:
                    Utility.SetProjectExtent(m_documentEditor.SelectedProject, false);
                    break;
                case 1:
                    Utility.SetProjectExtent(m_documentEditor.SelectedProject, true);
                    break;
            }
            // Bindings on the extent toggle re-read the project's ShowAreaOfInterest.
            RaisePropertyChanged("IsProjectExtentVisible");
        }

        /// <summary>
        /// Called when the SetProjectExtent command can execute status is required.
        /// </summary>
        private bool SetProjectExtentCommandCanExecute()
        {
            // Enabled only while a project is selected and has no area of interest, so an extent
            // is set once until it is cleared.
            if (m_documentEditor.SelectedProject != null && m_documentEditor.SelectedProject.AreaOfInterests.Count < 1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Called when the ShowProjectExtent command is executed.
        /// </summary>        
        private void ShowProjectExtentCommandExecute()
        {
            
        }

        /// <summary>
        /// Called when the ClearProjectExtent command is executed.
        /// </summary>        
        private void ClearProjectExtentCommandExecute()
        {
            // Hides the area display before clearing the list, then notifies the toggle binding.
            m_documentEditor.SelectedProject.ShowAreaOfInterest = false;
            m_documentEditor.SelectedProject.AreaOfInterests.Clear();
            RaisePropertyChanged("IsProjectExtentVisible");
        }

        /// <summary>
        /// Called when the ClearprojectExtent command can execute status is required.
        /// </summary>
        private bool ClearProjectExtentCommandCanExecute()
        {
            // Enabled only while a project has at least one area of interest.
            if (m_documentEditor.SelectedProject == null || m_documentEditor.SelectedProject.AreaOfInterests.Count < 1)
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// Called when ExtractTilePackage is executed.
        /// </summary>
        private void ExtractTilePackageCommandExecute()
        {
            // Single-file dialog for .tpk tile packages that must exist.
            WinForms.OpenFileDialog openFileDialog = new WinForms.OpenFileDialog();
            openFileDialog.Title = AppResources.Basemap_Open_Title;
            openFileDialog.Filter = AppResources.Tile_Package + " |*.tpk";
            openFileDialog.CheckFileExists = true;
            openFileDialog.CheckPathExists = true;
            openFileDialog.Multiselect = false;

            // Window.GetWindow(this) is this window, which implements IWin32Window, so it can own
            // the WinForms dialog.
            if (openFileDialog.ShowDialog((WinForms.IWin32Window)Window.GetWindow(this)) == WinForms.DialogResult.OK)
            {
                string defaultPath;
                // The default destination is the first basemap location, falling back to
                // UserDirectory.
                if (Custom.Default.BasemapLocations != null && Custom.Default.BasemapLocations.Count > 0)
                {
                    defaultPath = Custom.Default.BasemapLocations[0];
                }
                else
                {
                    defaultPath = Custom.Default.UserDirectory;
                }

                // The folder picker gets the window handle as owner; an empty result means the
                // user cancelled.
                var destination = BrowseFolder.SelectFolder(AppResources.Select_Destination_Folder, defaultPath, Handle);

                if (string.IsNullOrEmpty(destination))
                {
                    return;
                }

                // The finally block clears the busy indicator on every exit, including the early
                // returns inside the try.
                Throbber.Instance.SetBusy();
                try
                {
                    var packageName = Path.GetFileNameWithoutExtension(openFileDialog.FileName);
                    // The package unpacks into a folder named after it; "Streets.tpk" into
                    // destination\Streets, and an existing folder asks before overwriting.
                    var tileLocation = Path.Combine(destination, packageName);
                    if (Directory.Exists(tileLocation))
                    {
                        var msgResult = MessageBox.Show(this, string.Format(AppResources.Folder_Overwrite_Message, packageName), AppResources.MenuItem_ExtractTilePackage, MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if (msgResult == MessageBoxResult.No)
                        {
                            return;
                        }
                    }
                    // Extraction happens whether or not a project is open; the returned file path
                    // is what the tile layer model is built from.
                    string newMapAddFile = Utility.ExtractTilePackage(openFileDialog.FileName, destination);
                    // Only with an open project is the user asked whether to add the tiles as a
                    // layer.
                    if (m_documentEditor.SelectedProject != null && m_documentEditor.SelectedProject.IsOpen)
                    {
                        MessageBoxResult result = MessageBox.Show(this, string.Format(AppResources.App_AddTileLayer, packageName), AppResources.MenuItem_ExtractTilePackage,
                            MessageBoxButton.YesNo, MessageBoxImage.Question);
                        if (MessageBoxResult.No == result)
                        {
                            return;
                        }
                        TileCacheMapLayerModel tileCacheMapLayerModel = Utility.GetTileCacheMapLayerModel(newMapAddFile);
                        // Layer names are compared ignoring case, so a layer "STREETS" blocks
                        // adding "Streets".
                        if (CheckCacheMapLayerModelExists(m_documentEditor.SelectedProject.BaseMapLayerModels,tileCacheMapLayerModel))
                        {
                            MessageBox.Show(this, AppResources.MapLayerExists, AppResources.Exception, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                        // The resource path is recorded once in the project's local cache
                        // resources, keyed by the project's item GUID; these are saved when the
                        // window closes.
                        if (!ProjectLocalCacheResources.Instance[m_documentEditor.SelectedProject.ItemInfo.GUID].ContainsKey(tileCacheMapLayerModel.ResourcePath))
                        {
                            ProjectLocalCacheResources.Instance[m_documentEditor.SelectedProject.ItemInfo.GUID].Add(
                                                  tileCacheMapLayerModel.ResourcePath,
                                                  tileCacheMapLayerModel.Name);
                        }
                        // The new basemap goes to the front of the base map layer list.
                        m_documentEditor.SelectedProject.BaseMapLayerModels.Insert(0, tileCacheMapLayerModel);
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in extraction or adding is shown with its message and not
                    // logged.
                    MessageBox.Show(Window.GetWindow(this), ex.Message, AppResources.Exception, MessageBoxButton.OK, MessageBoxImage.Error);
                }
                finally
                {
                    Throbber.Instance.SetNotBusy();
                }
            }
        }

        /// <summary>
        /// Called to check tile package already downloaded into the project.
        /// </summary>
        private bool CheckCacheMapLayerModelExists(ObservableCollection<MapLayerModel> availableModels, MapLayerModel model)
        {
            // True when any existing layer has the same name, ignoring case.
            return availableModels.Where(mapLayerModel => string.Compare(mapLayerModel.Name, model.Name, true) == 0).Count() > 0;
        }

        /// <summary>
        /// Called when the ValidateProject command is executed.
        /// </summary> 
        private void ValidateProjectCommandExecute()
        {
            if (m_documentEditor.SelectedProject != null)
            {
                // Validation runs through the editor, not directly on the project.
                this.m_documentEditor.ValidateProject();
            }
        }

        private void CustomSettingsSaving(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Reset the project controllers
            _arcgisOnlineProjectController = null;
            // Both project controllers are rebuilt on next use with the saved URLs and
            // credentials.
            _arcgisOnlinePortalProjectController = null;
        }

        private IOnlineProjectController GetOnlineProjectController(int controllerId)
        {
            // Ids 2 and 4 both need a portal URL; the settings dialog is offered, and a URL still
            // empty afterwards returns null.
            if (controllerId == 2 || controllerId == 4)
            {
                if (string.IsNullOrEmpty(Custom.Default.ArcGISOnlinePortalUrl))
                {
                    ArcGISPortalSettingWindow window = new ArcGISPortalSettingWindow();
                    window.Owner = this;
                    window.ShowDialog();
                    if (string.IsNullOrEmpty(Custom.Default.ArcGISOnlinePortalUrl))
                    {
                        return null;
                    }
                }
            }

            switch (controllerId)
            {
                // Id 1: ArcGIS Online content server with the online project credential, built
                // once and cached until reset.
                case 1:
                    //Check if existing controller exists and is valid.
                    if (_arcgisOnlineProjectController != null)
                    {
                        return _arcgisOnlineProjectController;
                    }

                    return _arcgisOnlineProjectController =
                     new ArcGISOnlineProjectPackage
            {
                        DataSource = new ArcGISOnlineDataSource() { ResourceLocation = Custom.Default.ArcGISOnlineContentServer },
                        UserCredential = Custom.Default.ArcGISOnlineProjectCredential,
                        ArcGISProjectSubtype = ArcGISProjectSubtype.ArcGISOnline,
             };
                   
                    
                // Id 2: portal projects with the portal URL and credential, cached separately from
                // id 4 though built from the same settings.
                case 2:
                    //Check if existing controller exists and is valid.
                    if (_arcgisOnlinePortalProjectController != null)
                    {                        
                        return _arcgisOnlinePortalProjectController;
                    }

                    return _arcgisOnlinePortalProjectController =
                        new ArcGISOnlineProjectPackage
                        {                     
                    DataSource = new ArcGISOnlineDataSource() { ResourceLocation = Custom.Default.ArcGISOnlinePortalUrl },
                    UserCredential = Custom.Default.ArcGISOnlinePortalCredential,
                    ArcGISProjectSubtype = ArcGISProjectSubtype.Portal,
                        };

                // Id 3: a project server controller with a fresh WebDataSource and the project
                // server credential; it is cached for the life of the window, since nothing here
                // resets it.
                case 3:

                    //Check if existing controller exists and is valid.
                    if (_arcgisServerProjectController != null)
                    {
                        return _arcgisServerProjectController;
                    }
                    
                    //Create a new Controller and retrieve the projects from the server.
                    return _arcgisServerProjectController =
                        new WebProjectPackage
                        {
                            DataSource = new WebDataSource(),
                            UserCredential = Custom.Default.ProjectServerCredential,
                        };                

                // Id 4: portal feature services, used by Add Layers; it is reset when the portal
                // URL or credential changes.
                case 4:
                    // Feature service

                    //Check if existing controller exists and is valid.
                    if (_arcgisOnlinePortalFeatureServiceController != null)
                    {
                        return _arcgisOnlinePortalFeatureServiceController;
                    }

                    return _arcgisOnlinePortalFeatureServiceController =
                    new ArcGISOnlineProjectPackage
                    {            
                        DataSource = new ArcGISOnlineDataSource() { ResourceLocation = Custom.Default.ArcGISOnlinePortalUrl },
                        UserCredential = Custom.Default.ArcGISOnlinePortalCredential,
                        ArcGISProjectSubtype = ArcGISProjectSubtype.Portal,
            };
            }
            // Any other id, including 0, gets no controller.
            return null;
        }

        /// <summary>
        /// Updates the project title and image for the window header.
        /// </summary>
        private void UpdateTitle()
        {
           
            // The header is reset to the application title first, so with no project only that
            // title remains.
            MobileProjectApplication.Current.TitleImage = null;
            MobileProjectApplication.Current.Title = AppResources.ApplicationTitle;
            MobileProjectApplication.Current.TitleToolTip = AppResources.ApplicationTitle;
            this.Title = MobileProjectApplication.Current.Title;
            if (m_documentEditor.SelectedProject == null)
            {
                return;
            }


            string title = m_documentEditor.SelectedProject.Name;
            // The item info title wins over the project name; a project named "p1" titled "Roads"
            // gives "<application title> - Roads".
            if (!string.IsNullOrEmpty(m_documentEditor.SelectedProject.ItemInfo.Title))
            {
                title = m_documentEditor.SelectedProject.ItemInfo.Title;
            }

            MobileProjectApplication.Current.Title = title;

            // The window title appends the project title to the application title; the
            // application's own Title holds just the project title.
            this.Title += " - " + MobileProjectApplication.Current.Title;
        }


        /// <summary>
        /// Called when the Window has been presented.
        /// </summary>
        private void Window_ContentRendered(object sender, EventArgs e)
        {
            // The extension warning waits until the window is drawn so it has an owner on screen.
            if (!extensionsSuccess)
            {
                MessageBox.Show(this, AppResources.TaskOrExtensionFailedToLoad, AppResources.WarningCaption, MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            // Command line options
            if (!string.IsNullOrEmpty(m_commandLineFile))
            {
                ProjectDataSourceCollection archives = Custom.Default.DocumentHistory;
                // An existing history entry is reused when its location matches the argument
                // ignoring case.
                ProjectDataSource source = archives.Where(datasource => datasource.ResourceLocation.ToLower() == m_commandLineFile.ToLower()).FirstOrDefault();

                // An .amp argument opens directly, through a new FileDataSource when no history
                // entry matched.
                if (string.Compare(Path.GetExtension(m_commandLineFile), Path.GetExtension("*.amp"), true) == 0)
                {
                    if (source == null)
                    {
                        source = new FileDataSource();
                        source.ResourceLocation = m_commandLineFile;
                    }
                    OpenProjectFile(source);
                    return;
                }

                // A .wmpk argument is unpacked into UserDirectory and opened if a project path
                // came back; other extensions are ignored.
                if (string.Compare(Path.GetExtension(m_commandLineFile), Path.GetExtension("*.wmpk"), true) == 0)
                {
                    var path = Utility.Decompress(m_commandLineFile, Custom.Default.UserDirectory);
                    if (!string.IsNullOrEmpty(path))
                    {
                        ProjectDataSource source1 = new FileDataSource();
                        ((FileDataSource)source1).ResourceLocation = path;
                        OpenProjectFile(source1);
                    }
                }
            }
        }
    

        /// <summary>
        /// Called when content is to be shown.
        /// </summary>
        public void ShowContent(UIElement element)
        {
            // Showing the editor with a project opens that project and sets the header flag; any
            // other content clears it.
            if (element is ProjectDocumentEditor && m_documentEditor.SelectedProject != null)
            {
                m_documentEditor.SelectedProject.Open();
                applicationHeader.IsProjectOpen = true;
            }
            else
            {
                applicationHeader.IsProjectOpen = false;
            }
            UpdateTitle();
            // The title is refreshed before the fade transition shows the new content.
            transitionControl.ShowContent(element, TransitionType.Fade);
        }
        #endregion

        #region Messaging Methods

        // for data binding
        private void RaisePropertyChanged(string propertyName)
        {
            // Does nothing when no listener is attached.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        // for IWin32Window 
        public IntPtr Handle
        {
            get
            {
                // The window's native handle, used as the owner for WinForms dialogs and the
                // folder picker; it is available only once the window has a presentation source.
                PresentationSource presentationSource = PresentationSource.FromVisual(this) as HwndSource;
                return ((HwndSource)presentationSource).Handle;
            }
        }
        #endregion

    }
}
