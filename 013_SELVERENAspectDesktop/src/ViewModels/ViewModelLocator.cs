/*
 * Serves as the binding entry point that hands views their view models. Most properties resolve a
 * view model from App.Kernel through GetInstance on first read, keep it in a field, and add it to
 * a static list that the static Cleanup method walks. Main is held in a static field, so every
 * locator instance shares it. The other cached fields belong to one instance but still register in
 * the shared list. Update and About resolve on every read, and CadImport swaps its instance after
 * the first read. Three properties construct their view models directly, and two return
 * design-time dummies.
 */
using GalaSoft.MvvmLight;
using System.Collections.Generic;
using Ninject;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Common.Data;
using SELVEREN.Common.Logging;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Desktop.Views;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    /// <summary>
    /// This class contains static references to all the view models in the
    /// application and provides an entry point for the bindings.
    /// </summary>
    public class ViewModelLocator
    {
        /// <summary>
        /// Static, unlike the other cached fields, so the first MainViewModel resolved is returned
        /// by every ViewModelLocator instance.
        /// </summary>
        private static MainViewModel _main;
        /// <summary>
        /// Instance fields from here on: each locator instance keeps its own cached view model, yet
        /// all of them register in the one static CleanupList.
        /// </summary>
        private ProjectListViewModel _projectList;
        private CatalogListViewModel _catalogList;
        /// <summary>
        /// Shared by all locator instances. A view model is added once, when its field is first
        /// filled, so the static Cleanup visits them in the order they were first read. Nothing
        /// ever removes entries.
        /// </summary>
        private static readonly List<ICleanup> CleanupList = new List<ICleanup>();
        private MobileAppsViewModel _mobileApps;
        private LoadingViewModel _loading;
        private ActivationViewModel _activation;
        private MobileInstallViewModel _mobileInstall;
        private ExportProjectViewModel _exportProjectViewModel;
        private MenuViewModel _menuViewModel;
        private ExportCatalogViewModel _exportCatalogViewModel;
        private ImportCatalogViewModel _importCatalogViewModel;
        private AttributesEditorViewModel _attributesEditor;
        private LabelColorViewModel _labelColorLightbox;
        private BaseMapViewModel _basemapViewModel;
        private ObjectContextMenuViewModel _objectContextMenuViewModel;
        private ImportFileViewModel _importFile;
        private GenerateReportViewModel _generateReportViewModel;
        private CadImportViewModel _cadImportLightbox;
        private FreeVersionMessageViewModel _freeVersionMessageViewModel;
        private LayerFilterEditorViewModel _layerFilterEditor;
        private FilterCopierViewModel _filterCopier;
        private PreferencesViewModel _preferences;

        /// <summary>
        /// Gets the Main property.
        /// This property helps WPF designers design and test with real code executing. How fun!
        /// </summary>
        public MainViewModel Main
        {
            get
            {
                // The lazy pattern repeated by most properties below: the kernel is asked only
                // while the field is null, so later reads return the same object and it enters
                // CleanupList just once.
                if (_main == null)
                {
                    _main = GetInstance<MainViewModel>();
                    // Registered right after creation so the static Cleanup reaches it.
                    CleanupList.Add(_main);
                }

                return _main;
            }
        }
        /// <summary>
        ///Gets the Projects property.
        ///This property helps WPF designers design and test with real code executing. How fun!
        /// </summary>
        public ProjectListViewModel ProjectList
        {
            get
            {
                if (_projectList == null)
                {
                    _projectList = GetInstance<ProjectListViewModel>();
                    CleanupList.Add(_projectList);
                }

                return _projectList;
            }
        }

        /// <summary>
        ///Gets the Catalogs property.
        ///This property helps WPF designers design and test with real code executing. How fun!
        /// </summary>
        public CatalogListViewModel CatalogList
        {
            get
            {
                if (_catalogList == null)
                {
                    _catalogList = GetInstance<CatalogListViewModel>();
                    CleanupList.Add(_catalogList);
                }

                return _catalogList;
            }
        }

        /// <summary>
        /// Gets the MobileApps property.
        /// </summary>
        public MobileAppsViewModel MobileApps
        {
            get
            {
                if (_mobileApps == null)
                {
                    _mobileApps = GetInstance<MobileAppsViewModel>();
                    CleanupList.Add(_mobileApps);
                }

                return _mobileApps;
            }
        }

        /// <summary>
        /// Gets the Loading property.
        /// </summary>
        public LoadingViewModel Loading
        {
            get
            {
                if (_loading == null)
                {
                    _loading = GetInstance<LoadingViewModel>();
                    CleanupList.Add(_loading);
                }

                return _loading;
            }
        }

        public PreferencesViewModel Preferences
        {
            get
            {
                if (_preferences == null)
                {
                    _preferences = GetInstance<PreferencesViewModel>();
                    CleanupList.Add(_preferences);
                }

                return _preferences;
            }
        }

        public UpdateViewModel Update
        {
            // Not cached: every read calls GetInstance again and the result is never added to
            // CleanupList. Whether two reads give the same object depends only on how the kernel
            // binds UpdateViewModel.
            get { return GetInstance<UpdateViewModel>(); }
        }

        /// <summary>
        /// Gets the Activation property.
        /// </summary>
        public ActivationViewModel Activation
        {
            get
            {
                if (_activation == null)
                {
                    _activation = GetInstance<ActivationViewModel>();
                    CleanupList.Add(_activation);
                }

                return _activation;
            }
        }

        /// <summary>
        /// Gets the MobileInstall property.
        /// </summary>
        public MobileInstallViewModel MobileInstall
        {
            get
            {
                if (_mobileInstall == null)
                {
                    _mobileInstall = GetInstance<MobileInstallViewModel>();
                    CleanupList.Add(_mobileInstall);
                }

                return _mobileInstall;
            }
        }

        /// <summary>
        /// Gets the About property.
        /// </summary>
        public AboutViewModel About
        {
            // Like Update, this is resolved on each read and left out of the cleanup list.
            get { return GetInstance<AboutViewModel>(); }
        }

        /// <summary>
        /// Gets the Menu property.
        /// </summary>
        public MenuViewModel Menu
        {
            get
            {
                if (_menuViewModel == null)
                {
                    _menuViewModel = GetInstance<MenuViewModel>();
                    CleanupList.Add(_menuViewModel);
                }

                return _menuViewModel;
            }
        }

        /// <summary>
        /// Gets the ViewModel property.
        /// </summary>
        public ExportProjectViewModel ExportProjectViewModel
        {
            get
            {
                if (_exportProjectViewModel == null)
                {
                    _exportProjectViewModel = GetInstance<ExportProjectViewModel>();
                    CleanupList.Add(_exportProjectViewModel);
                }

                return _exportProjectViewModel;
            }
        }

        /// <summary>
        /// This is a dummy for the design time data because there is no supported way to do parameterized binding in Blend.
        /// It is better to use ViewModelLocator.ProjectViewModel.{SomeDataField}
        /// </summary>
        public PartsEditViewModel PartsEditViewModel
        {
            get
            {
                // IsInDesignModeStatic is true only inside a XAML designer. There the view model
                // is built with null for all four constructor arguments, so the designer has an
                // object to bind to.
                if (ViewModelBase.IsInDesignModeStatic)
                {
                    return new PartsEditViewModel(null, null, null, null);
                }

                // At run time, bindings to this property get null.
                return null;
            }
        }

        /// <summary>
        /// This is a dummy for the design time data because there is no supported way to do parameterized binding in Blend.
        /// It is better to use ViewModelLocator.ProjectViewModel.{SomeDataField}
        /// </summary>
        public ManageProjectViewModel ProjectViewModel
        {
            get
            {
                if (ViewModelBase.IsInDesignModeStatic)
                {
                    // One new, unattached Esri map feeds both the map wrapper and the draw
                    // wrapper, so the design-time view model gets all five dependencies without
                    // touching the kernel.
                    var esriProject = new ESRI.ArcGIS.Client.Map();
                    // The license provider is given a new LicenseServer over a new HttpServer,
                    // with null as its third argument.
                    return new ManageProjectViewModel(new EsriMap(esriProject), new EsriDrawWrapper(new ESRI.ArcGIS.Client.Draw(esriProject)), new SELVEREN.Common.Licensing.LocalLicenseProvider<AspectLicense>(Locations.ActivationFile, new SELVEREN.Common.Licensing.LicenseServer(new SELVEREN.Common.Web.HttpServer()), null), new SELVEREN.Aspect.Features.Catalog.CatalogManager(), new SqlCeProject(string.Empty));
                }

                return null;
            }
        }

        /// <summary>
        /// Gets the Export Catalog Lightbox property.
        /// </summary>
        public ExportCatalogViewModel ExportCatalogViewModel
        {
            get
            {
                if (_exportCatalogViewModel == null)
                {
                    _exportCatalogViewModel = GetInstance<ExportCatalogViewModel>();
                    CleanupList.Add(_exportCatalogViewModel);
                }

                return _exportCatalogViewModel;
            }
        }

        /// <summary>
        /// Gets the Import Catalog Lightbox property.
        /// </summary>
        public ImportCatalogViewModel ImportCatalogViewModel
        {
            get
            {
                if (_importCatalogViewModel == null)
                {
                    _importCatalogViewModel = GetInstance<ImportCatalogViewModel>();
                    CleanupList.Add(_importCatalogViewModel);
                }

                return _importCatalogViewModel;
            }
        }

        public AttributesEditorViewModel AttributesEditorViewModel
        {
            get
            {
                if (_attributesEditor == null)
                {
                    _attributesEditor = GetInstance<AttributesEditorViewModel>();
                    CleanupList.Add(_attributesEditor);
                }

                return _attributesEditor;
            }
        }

        public LabelColorViewModel LabelColorLightbox
        {
            get
            {
                if (_labelColorLightbox == null)
                {
                    _labelColorLightbox = GetInstance<LabelColorViewModel>();
                    CleanupList.Add(_labelColorLightbox);
                }

                return _labelColorLightbox;
            }
        }

        public BaseMapViewModel BasemapDownloadLightbox
        {
            get
            {
                if (_basemapViewModel == null)
                {
                    _basemapViewModel = GetInstance<BaseMapViewModel>();
                    CleanupList.Add(_basemapViewModel);
                }

                return _basemapViewModel;
            }
        }

        public ObjectContextMenuViewModel ObjectContextMenuViewModel
        {
            get
            {
                if (_objectContextMenuViewModel == null)
                {
                    _objectContextMenuViewModel = GetInstance<ObjectContextMenuViewModel>();
                    CleanupList.Add(_objectContextMenuViewModel);
                }

                return _objectContextMenuViewModel;
            }
        }

        public ImportFileViewModel ImportFileViewModel
        {
            get
            {
                if (_importFile == null)
                {
                    _importFile = GetInstance<ImportFileViewModel>();
                    CleanupList.Add(_importFile);
                }

                return _importFile;
            }
        }

        public GenerateReportViewModel GenerateReportViewModel
        {
            get
            {
                if (_generateReportViewModel == null)
                {
                    _generateReportViewModel = GetInstance<GenerateReportViewModel>();
                    CleanupList.Add(_generateReportViewModel);
                }

                return _generateReportViewModel;
            }
        }

        public CadImportViewModel CadImport
        {
            get
            {
                // The first read resolves and registers the instance like the other properties.
                if (_cadImportLightbox == null)
                {
                    _cadImportLightbox = GetInstance<CadImportViewModel>();
                    CleanupList.Add(_cadImportLightbox);
                }
                else
                {
                    // Every later read calls Cleanup on the instance held so far and then resolves
                    // a new one, so each binding that reads CadImport receives a freshly resolved
                    // view model.
                    _cadImportLightbox.Cleanup();
                    _cadImportLightbox = GetInstance<CadImportViewModel>();
                }

                return _cadImportLightbox;
            }
        }

        public FreeVersionMessageViewModel FreeVersionMessageViewModel
        {
            // Created with new rather than from the kernel, and never added to CleanupList, so the
            // static Cleanup does not reach it. The ?? assignment caches it on first read.
            get { return _freeVersionMessageViewModel ?? (_freeVersionMessageViewModel = new FreeVersionMessageViewModel()); }
        }

        public LayerFilterEditorViewModel LayerFilterEditor
        {
            // Same direct construction and caching, passing null as the single constructor
            // argument.
            get { return _layerFilterEditor ?? (_layerFilterEditor = new LayerFilterEditorViewModel(null)); }
        }

        public FilterCopierViewModel FilterCopier
        {
            // Also constructed directly, with no arguments, and cached on first read.
            get { return _filterCopier ?? (_filterCopier = new FilterCopierViewModel()); }
        }

        /// <summary>
        /// The single route to the kernel for the resolving properties above. Any exception thrown
        /// while resolving is logged with its message and the exception itself.
        /// </summary>
        private static T GetInstance<T>()
        {
            try
            {
                // The application's kernel, so the view models share its singletons (project and
                // catalog managers) with the windows that resolve from App.Kernel.
                return App.Kernel.Get<T>();
            }
            catch (System.Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                // The bare throw rethrows the same exception with its original stack trace, so the
                // property read that triggered resolution still fails.
                throw;
            }
        }

        /// <summary>
        /// Cleans up all the resources.
        /// </summary>
        public static void Cleanup()
        {
            // Calls Cleanup on each registered view model in registration order; view models that
            // were never read are absent and get no call. An exception from one item ends the
            // loop, and later items are not cleaned up.
            foreach (var cleanupItem in CleanupList)
            {
                cleanupItem.Cleanup();
            }
        }
    }
}
