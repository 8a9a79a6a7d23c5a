/*
 * Drives the project map window by tying an ArcGIS map, an editor, a rectangle draw tool and a
 * layer manager to ribbon commands for panning, zooming, editing parts, adding areas and valve
 * coverage, importing, exporting and reporting. A single MapMode value, changed through
 * SetMapMode, decides which of the editor, the draw tool and the part browser are active. The mode
 * in effect before the last change is kept so that ResetMapMode can return to it once an add, area
 * or coverage session ends. LayerManager and EditTracker work only after Initialize, which the
 * constructor calls when autoInitialize is true. Selecting a graphic recomputes which context
 * buttons are visible, and several commands are disabled while a lightbox is open because
 * IsRibbonEnabled follows lightbox visibility.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Data;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;
    using Aspect.ArcGIS;
    using Aspect.Desktop.ArcGIS;
    using Aspect.Desktop.ArcGIS.Editing;
    using Aspect.Desktop.Messages;
    using Aspect.Desktop.Views;
    using Aspect.Desktop.Views.Controls;
    using Aspect.Features;
    using Aspect.Features.Attributes;
    using Aspect.Features.Catalog;
    using Aspect.GdbExporterApp;
    using Aspect.Projects;
    using Aspect.Symbology;
    using Common;
    using Common.Data;
    using Common.Licensing;
    using Common.Logging;
    using ESRI.ArcGIS.Client;
    using ESRI.ArcGIS.Client.Geometry;
    using ESRI.ArcGIS.Client.Symbols;
    using ESRI.ArcGIS.Client.Toolkit;
    using GalaSoft.MvvmLight.Command;
    using GalaSoft.MvvmLight.Messaging;
    using Microsoft.Win32;
    using Ninject;
    using App = SELVEREN.Aspect.Desktop.App;

    /// <summary>
    /// The base constructor receives LightboxHost.ProjectViewWindow, so lightboxes shown from here
    /// open in the project view window, and OnLightboxHide is overridden to collect their results.
    /// </summary>
    public class ManageProjectViewModel : LightboxHostViewModelBase, IMapViewModel
    {
        #region Private Constants

        /// <summary>
        /// Each export constant is both the text exposed for the export choices and the key
        /// ExportProject switches on, so changing a value changes both; KML_FILE is the only choice
        /// exempt from the licence check.
        /// </summary>
        private const string CSV_FILE = "to CSV file";
        private const string GDB_FILE = "to File Geodatabase";
        private const string KML_FILE = "to KML file";
        private const string SHAPE_FILE = "to Shapefile";
        private const string IMAGE_EXPORT = "Images";
        /// <summary>
        /// Assigned to Map.MinimumResolution in OnMapLayersInitialized once the layer collection
        /// reports it is initialized.
        /// </summary>
        private const double MIN_RESOLUTION = 0.033;
        /// <summary>
        /// Smallest span, in map units, that GetMinimumExtent allows a zoom target in each
        /// direction; a zero-width point extent becomes 50 wide, 25 on either side.
        /// </summary>
        private const int MIN_EXTENT_SPAN = 50;
        /// <summary>
        /// Final scale GetMinimumExtent applies to every envelope that is not degenerate, leaving a
        /// margin around the target: a 50-unit span becomes 65.
        /// </summary>
        private const double EXTENT_RESIZE_FACTOR = 1.3;

        #endregion

        #region Private Fields

        /// <summary>
        /// Cached name of IsRibbonEnabled, computed from an expression on first set; because it is
        /// static, all instances share it.
        /// </summary>
        private static string _isRibbonEnabledPropertyName;
        private readonly SearchAddressViewModel _addressLookupViewModel;
        private readonly BaseMapViewModel _baseMap;
        private readonly CatalogManager _catalogManager;
        private readonly IDraw _clientDraw;
        private readonly IEsriEditor _editor;
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        private readonly IEsriMap _map;
        private readonly PartBrowserViewModel _partBrowser;
        private readonly IProjectStorage _projectStorage;

        private ICommand _addValveCoverageCommand;

        private ICommand _deleteSelectedCommand;

        /// <summary>
        /// One provider per tiled layer that had TileInfo when InitializeMap ran; it is null until
        /// then, which is why OnExtentChanging is subscribed only inside InitializeMap.
        /// </summary>
        private DynamicLodProvider[] _dynamicLodProviders;

        private EditsTracker _editTracker;

        private bool _editingEnabled;

        /// <summary>
        /// True between LabelColorEditCommand and LabelSelectorClosedCmd; setting
        /// SelectedLabelColor writes the colour back to the graphic only while this is true.
        /// </summary>
        private bool _editingLabelColor;

        private ICommand _exportProjectCommand;
        private bool _inValveCoverageMode;
        private bool _isAddAreaButtonVisible;
        /// <summary>
        /// Set by Initialize; LayerManager and EditTracker throw InvalidOperationException while it
        /// is false.
        /// </summary>
        private bool _isInitialized;

        private bool _isLabelColorButtonVisible;

        private bool _isRibbonEnabled;

        private bool _isSymbologyButtonVisible;

        private bool _isValveCoverageButtonVisible;
        private ICommand _labelColorEditCommand;
        private ICommand _labelSelectorClosedCmd;
        private MultiLayerManager _layerManager;
        private MapMode _mapMode;
        /// <summary>
        /// Lazily cached property name used for MapMode change notifications.
        /// </summary>
        private string _mapModePropertyName;
        /// <summary>
        /// Mode in effect before the last change of MapMode; ResetMapMode returns to it, except
        /// that add-type modes fall back to Select.
        /// </summary>
        private MapMode _previousMapMode;
        private ICommand _saveEditsCommand;
        private Graphic _selectedGraphic;
        private Color _selectedLabelColor;
        private MultiLayer _selectedZoomLayer;
        private ICommand _setMapModeCommand;
        private ICommand _showAttributesCommand;
        private ICommand _showImportLightBoxCommand;
        private ICommand _showLabelColorLightboxCmd;
        private ICommand _showPartBrowserCommand;
        private ICommand _symbologySelectedCommand;
        private ICommand _toggleEditModeCommand;
        private ICommand _zoomToProjectExtentCommand;
        private ICommand _generateReportCommand;
        private ICommand _undoCommand;
        private ICommand _redoCommand;

        #endregion

        #region Constructors

        /// <summary>
        /// Throws on a null map, licence provider, storage container or editor; catalogManager,
        /// clientDraw and layerCollection are not checked here, though clientDraw and
        /// layerCollection are used unconditionally below.
        /// </summary>
        public ManageProjectViewModel(IEsriMap map, IDraw clientDraw, LicenseProvider<AspectLicense> licenseProvider, CatalogManager catalogManager, IDataContainer<ProjectStorage> projectStorageContainer, ILayerCollection layerCollection, IEsriEditor editor, bool autoInitialize)
            : base(LightboxHost.ProjectViewWindow)
        {
            if (map == null)
                throw new ArgumentNullException("map");
            if (licenseProvider == null)
                throw new ArgumentNullException("licenseProvider");
            if (projectStorageContainer == null)
                throw new ArgumentNullException("projectStorageContainer");
            if (editor == null)
                throw new ArgumentNullException("editor");

            _projectStorageContainer = projectStorageContainer;
            _licenseProvider = licenseProvider;
            _projectStorage = projectStorageContainer.Storage;
            _catalogManager = catalogManager;
            _map = map;
            _editor = editor;
            _clientDraw = clientDraw;

            // A mouse-down on the map re-applies the current map mode, which in Select mode
            // restarts a new editor selection.
            Map.PreviewMouseDown += OnMapMouseDown;
            // Builds a converter from Web Mercator (WKID 102100) to WGS84 once; MouseMove uses it
            // to show longitude and latitude for the pointer.
            var wgs84Srs = ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReference.CreateWgs84SpatialReference();
            var webMercatorSrs = ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReference.Create(102100);
            _wgs84Converter = new ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReferenceConverter(webMercatorSrs, wgs84Srs);

            // The ribbon starts enabled, and ReportHasChanges starts true so the first report
            // lightbox is told the project has changed.
            IsRibbonEnabled = true;
            ReportHasChanges = true;
            // Disables the ribbon while any lightbox is visible; see OnLightboxContentChanged.
            LightboxContentChanged += OnLightboxContentChanged;
            _addressLookupViewModel = new SearchAddressViewModel();
            _addressLookupViewModel.LocationSelected += OnLocationSelected;
            _partBrowser = new PartBrowserViewModel(_catalogManager);
            PartBrowser.BrowserPartSelected += OnPartBrowserPartSelected;
            PartBrowser.SelectionCancelled += OnPartBrowserSelectionCancelled;
            // The basemap view model gets the project's id here, but its LayerManager is only
            // assigned later, in Initialize.
            _baseMap = new BaseMapViewModel(_projectStorage.GetProjectInfo().Id, null, licenseProvider, Map);
            BaseMap.CreationComplete += OnBasemapCreationComplete;

            // The layer collection is attached to the map before the manager is built from it, and
            // its LayersInitialized event is what sets the minimum resolution.
            _map.Layers = layerCollection;
            layerCollection.LayersInitialized += OnMapLayersInitialized;

            // When autoInitialize is false the caller must call Initialize before anything touches
            // LayerManager or EditTracker, including the EditingEnabled setter and most CanExecute
            // checks.
            if (autoInitialize)
            {
                // The manager is built over the native layer list and the tracker is built from
                // that same manager, so both work on one layer set.
                MultiLayerManager manager = new MultiLayerManager(layerCollection.GetLayerCollection(), _map, _projectStorage);

                Initialize(manager, new EditsTracker(manager, Editor, this, _catalogManager, _projectStorage));
            }

            // The draw tool serves only the ZoomIn and ZoomOut rectangles: a black-bordered,
            // translucent blue rectangle whose DrawComplete event is handled by
            // OnClientDrawCompleted.
            FillSymbol symbol = new SimpleFillSymbol
            {
                BorderBrush = Brushes.Black,
                BorderThickness = 2.0,
                Fill = new SolidColorBrush(Colors.CornflowerBlue)
                {
                    Opacity = .45
                }
            };
            _clientDraw.FillSymbol = symbol;
            _clientDraw.DrawMode = DrawMode.Rectangle;
            _clientDraw.DrawComplete += new EventHandler<DrawEventArgs>(OnClientDrawCompleted);

            // Export button visibility depends on the licence provision read once here; a later
            // licence change is not reflected until a new view model is built.
            LoadExportOptions();
            // The scale bar starts white; the report flow switches it to black and OnLightboxHide
            // restores white.
            ScalebarColor = Brushes.White;
        }

        #region Map Mouse Move
        /// <summary>
        /// Handles Mouse move events from the map
        /// </summary>
        public ICommand MouseMoveCommand
        {
            get
            {
                // Created once on first access; as a RelayCommand<MouseEventArgs>, its parameter
                // must be the mouse event args.
                return _mouseMoveCommand ?? (_mouseMoveCommand = new RelayCommand<MouseEventArgs>(MouseMove));
            }
        }

        /// <summary>
        /// Does nothing until the map has an extent, or when the screen point cannot be mapped.
        /// With wrap-around on, the point is first normalized to the central meridian. The Web
        /// Mercator point is then converted to WGS84, rounded to six decimals and shown together
        /// with the current resolution and the unconverted map X and Y.
        /// </summary>
        private void MouseMove(MouseEventArgs e)
        {
            var map = _map.GetNativeMap();
            if (map.Extent != null)
            {
                var p = e.GetPosition(map);
                var mp = map.ScreenToMap(p);
                if (mp != null)
                {
                    if (map.WrapAroundIsActive)
                        mp = ESRI.ArcGIS.Client.Geometry.Geometry.NormalizeCentralMeridian(mp) as MapPoint;

                    if (mp != null)
                    {
                        var mapPoint = mp.ToMobileSdk();
                        var wgs84 = _wgs84Converter.FromSpatialReference1ToSpatialReference2(mapPoint.Coordinate);
                        MouseMapCoordinates = string.Format("X: {0}  Y: {1}  Resolution: {2}  X': {3}  Y': {4}", Math.Round(wgs84.X, 6), Math.Round(wgs84.Y, 6), _map.GetNativeMap().Resolution, mp.X, mp.Y);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Convenience constructor: creates a fresh layer collection and an EsriEditor bound to the
        /// native map, in continuous mode with rectangle selection, and always auto-initializes.
        /// </summary>
        public ManageProjectViewModel(IEsriMap map, IDraw clientDraw, LicenseProvider<AspectLicense> licenseProvider, CatalogManager catalogManager, IDataContainer<ProjectStorage> projectStorage)
            : this(map,
                   clientDraw,
                   licenseProvider,
                   catalogManager,
                   projectStorage,
                   new LayerCollectionWrapper(new LayerCollection()),
                   new EsriEditor
                   {
                       Map = map.GetNativeMap(),
                       ContinuousMode = true,
                       SelectionMode = DrawMode.Rectangle
                   },
                   true)
        {
        }

        /// <summary>
        /// Resolves the catalog manager and the current project's storage container from the
        /// application kernel and wraps a new Draw on the native map; a null current project is
        /// rejected by the main constructor's null check.
        /// </summary>
        public ManageProjectViewModel(IEsriMap map, LicenseProvider<AspectLicense> licenseProvider)
            : this(map,
                   new EsriDrawWrapper(new Draw(map.GetNativeMap())),
                   licenseProvider,
                   App.Kernel.Get<CatalogManager>(),
                   App.Kernel.Get<ProjectManager>().CurrentProject)
        {
        }

        #endregion

        #region Map Resolution Dependant Loading

        /// <summary>
        /// Runs through InitializeMapCommand. It zooms to the project extent first, then builds
        /// level-of-detail providers from the tiled layers present at that moment and starts
        /// feeding them extent changes. Tiled layers added later get no provider.
        /// </summary>
        private void InitializeMap()
        {
            ZoomToProjectExtent();
            _dynamicLodProviders =
                Map.GetNativeMap().Layers.OfType<TiledLayer>().Where(n => n.TileInfo != null).Select(
                    layer => new DynamicLodProvider(layer, _map.GetNativeMap())).ToArray();

            _map.GetNativeMap().ExtentChanged += OnExtentChanging;
        }
        #endregion

        #region Map ExtentChanged
        /// <summary>
        /// Handles every ExtentChanged of the native map; each provider receives the new extent and
        /// the map's current resolution.
        /// </summary>
        private void OnExtentChanging(object sender, ExtentEventArgs extentEventArgs)
        {
            foreach (var item in _dynamicLodProviders)
            {
                item.Update(extentEventArgs.NewExtent, _map.GetNativeMap().Resolution);
            }
        }
        #endregion

        #region Map Editing

        #region Edit Command
        public ICommand ToggleEditModeCommand
        {
            // CanToggleEditMode blocks toggling during add-area or valve-coverage sessions and
            // while the ribbon is disabled.
            get { return _toggleEditModeCommand ?? (_toggleEditModeCommand = new RelayCommand(ToggleEditMode, CanToggleEditMode)); }
        }

        public ICommand SaveEditsCommand
        {
            // Enabled only when the tracker is dirty and editing is on; see CanSaveEdits.
            get { return _saveEditsCommand ?? (_saveEditsCommand = new RelayCommand(SaveEdits, CanSaveEdits)); }
        }
        #endregion

        #region Zoom and Pan
        public SELVEREN.Aspect.Desktop.ArcGIS.MultiLayer SelectedZoomLayer
        {
            get
            {
                return _selectedZoomLayer;
            }
            set
            {
                _selectedZoomLayer = value;
                RaisePropertyChanged(() => this.SelectedZoomLayer);
                if (value != null)
                {
                    // The zoom is queued on the dispatcher instead of running inline, and the
                    // lambda reads the field when it runs, so if the selection changes again
                    // first, the later layer is zoomed to. Setting null only clears the selection.
                    System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(() => ZoomToLayer(_selectedZoomLayer)));
                }
            }
        }

        public ICommand ZoomToProjectExtentCommand
        {
            // A null CanExecute makes it always executable; with neither a features extent nor a
            // basemap extent, ZoomToProjectExtent simply returns.
            get { return _zoomToProjectExtentCommand ?? (_zoomToProjectExtentCommand = new RelayCommand(ZoomToProjectExtent, null)); }
        }

        #endregion

        #region Import
        public ICommand ShowImportKmlLightBoxCommand
        {
            // A null CanExecute makes it always executable; the licence check happens inside
            // ShowImportKmlLightBox.
            get { return _showImportKmlLightBoxCommand ?? (_showImportKmlLightBoxCommand = new RelayCommand(ShowImportKmlLightBox, null)); }
        }

        public ICommand ShowImportLightBoxCommand
        {
            // CanShowImportLightBox enables it for a valid ProPlus licence, any Enterprise licence
            // and any Free licence; ShowImportCadLightBox then sends Free users to the
            // free-version lightbox.
            get { return _showImportLightBoxCommand ?? (_showImportLightBoxCommand = new RelayCommand(ShowImportCadLightBox, CanShowImportLightBox)); }
        }

        #endregion

        #region Part Edit Events
        /// <summary>
        /// Shows the Part Browser
        /// </summary>
        public ICommand ShowPartBrowserCommand
        {
            // Enabled only in Add mode, with editing on and the browser hidden.
            get { return _showPartBrowserCommand ?? (_showPartBrowserCommand = new RelayCommand(ShowPartBrowser, CanShowPartBrowser)); }
        }

        public ICommand ShowAttributesCommand
        {
            get
            {
                // Both delegates read SelectedGraphic when they run, not when the command is
                // created.
                return _showAttributesCommand ??
                       (_showAttributesCommand = new RelayCommand(() => ShowAttributes(SelectedGraphic as SpatialFeatureGraphic), () => CanShowAttributes(SelectedGraphic)));
            }
        }
        #endregion

        #region Label Color
        public ICommand LabelColorEditCommand
        {
            // Enabled whenever editing is on and something is selected; executing it only raises
            // the flag that lets changes to SelectedLabelColor be saved.
            get { return _labelColorEditCommand ?? (_labelColorEditCommand = new RelayCommand(EnableLabelColorEditing, CanEnableLabelEditing)); }
        }

        public ICommand LabelSelectorClosedCmd
        {
            // Clears the save flag when the colour selector closes, so later colour updates driven
            // by selection changes are not written back.
            get { return _labelSelectorClosedCmd ?? (_labelSelectorClosedCmd = new RelayCommand(DisableLabelColorEdit)); }
        }

        public Color SelectedLabelColor
        {
            get
            {
                return _selectedLabelColor;
            }
            set
            {
                _selectedLabelColor = value;
                // Only want to modify the graphic when the user is doing this. Not when we are setting the value.
                // Consider adding custom IsSelected type property to the graphics.
                if (_editingLabelColor)
                {
                    LabelColorViewModel.SaveLabelColor(_selectedLabelColor, SelectedGraphic, EditTracker, LayerManager);
                }

                RaisePropertyChanged(() => this.SelectedLabelColor);
            }
        }

        public bool InLabelColorEditMode
        {
            get { return _editingLabelColor; }
        }
        #endregion

        #region Export

        public ICommand ExportProjectCommand
        {
            // The string parameter selects the export type; CanExportProject requires at least one
            // object layer and an enabled ribbon.
            get { return _exportProjectCommand ?? (_exportProjectCommand = new RelayCommand<string>(ExportProject, CanExportProject)); }
        }
        #endregion

        #region Coverage Commands

        public ICommand AddValveCoverageCommand
        {
            get
            {
                // Executing first makes the given graphic the selection and then forces
                // AddCoverage, because ChangeToAddCoverageMode works from SelectedGraphic;
                // forceSet makes SetMapMode proceed even when AddCoverage is already current.
                return _addValveCoverageCommand
                    ??
                    (_addValveCoverageCommand =
                     new RelayCommand<Graphic>(graphic =>
                                                   {
                                                       SelectedGraphic = graphic;
                                                       SetMapMode(MapMode.AddCoverage, true);
                                                   },
                                               graphic => EditingEnabled && CheckIfSelectedPartCanHaveValveCoverage(graphic)));
            }
        }

        /// <summary>
        /// Throws InvalidOperationException until Initialize has run.
        /// </summary>
        public MultiLayerManager LayerManager
        {
            get
            {
                ThrowIfNotInitialized();
                return _layerManager;
            }
        }

        #endregion

        #region MapMode Commands

        #region LabelColorLightbox Command

        public ICommand ShowLabelColorLightboxCommand
        {
            get
            {
                // Enabled under the same rule as the label-colour button: editing is on and a
                // label, feature or attached-geometry graphic is selected.
                return _showLabelColorLightboxCmd ?? (_showLabelColorLightboxCmd = new RelayCommand(ShowLabelColorLightbox, () =>
                                                                                                                                  CanShowLabelColorButton(SelectedGraphic)));
            }
        }
        #endregion

        public bool IsAddAreaButtonVisible
        {
            get
            {
                return _isAddAreaButtonVisible;
            }
            set
            {
                _isAddAreaButtonVisible = value;
                RaisePropertyChanged(() => this.IsAddAreaButtonVisible);
            }
        }

        public ICommand DeleteSelectedCommand
        {
            // CanDeleteSelected requires an enabled ribbon, editing on, at least one selected
            // graphic in the layer manager, and a selection other than a lone label.
            get { return _deleteSelectedCommand ?? (_deleteSelectedCommand = new RelayCommand(DeleteSelected, CanDeleteSelected)); }
        }

        /// <summary>
        /// Processes mode change ( sets mode )
        /// </summary>
        public MapMode MapMode
        {
            get { return _mapMode; }
            // Setting the same value only logs. Otherwise the old value moves to _previousMapMode
            // before the new one is stored, and that is what ResetMapMode later restores. The
            // setter does not reconfigure the editor or the draw tool; SetMapMode does that and
            // then assigns this property.
            set
            {
                if (_mapMode == value)
                {
                    ErrorLogger.Debug("Map mode already set to " + value);
                }
                else
                {
                    _previousMapMode = _mapMode;
                    _mapMode = value;
                    RaisePropertyChanged(_mapModePropertyName ?? (_mapModePropertyName = HelperMethods.GetPropertyName<MapMode>(() => MapMode)));
                    ErrorLogger.Debug("Map mode changed to " + _mapMode);
                }
            }
        }

        public ICommand SetMapModeCommand
        {
            // Every mode set through this command is forced, so clicking the current mode again
            // still runs the full setup for that mode.
            get { return _setMapModeCommand ?? (_setMapModeCommand = new RelayCommand<MapMode>(mode => SetMapMode(mode, true), CanSetMapMode)); }
        }

        public ICommand SymbologySelectedCommand
        {
            // Enabled for an attached-geometry selection while editing is on; executing it flags
            // the layer manager's selected symbol settings to show the symbology lightbox.
            get { return _symbologySelectedCommand ?? (_symbologySelectedCommand = new RelayCommand(ShowSymbologyLightBox, CanShowSymbologyLightBox)); }
        }
        #endregion

        #region Properties
        public PartBrowserViewModel PartBrowser
        {
            get { return _partBrowser; }
        }

        public bool EditingEnabled
        {
            get { return _editingEnabled; }
            set
            {
                _editingEnabled = value;
                RaisePropertyChanged(() => this.EditingEnabled);
                // the edit enabled property effects the properties of the selected graphic
                SelectedGraphic = _selectedGraphic;

                // Layer filters are switched off for the whole edit session and back on when it
                // ends; this uses _layerManager directly, so Initialize must have run.
                if (_editingEnabled)
                {
                    _layerManager.DisableFilters();
                }
                else
                {
                    _layerManager.EnableFilters();
                }
            }
        }

        public bool InValveCoverageMode
        {
            get
            {
                return _inValveCoverageMode;
            }
            private set
            {
                _inValveCoverageMode = value;
                RaisePropertyChanged(() => this.InValveCoverageMode);
            }
        }

        public Graphic SelectedGraphic
        {
            get { return _selectedGraphic; }
            set
            {
                _selectedGraphic = value;

                // Every selection change, including to null, refreshes the label colour and all
                // four context-button flags; each of the four visibility helpers below returns
                // false for null.
                SelectedLabelColor = LabelColorViewModel.GetLabelColorFromGraphic(_selectedGraphic, ProjectStorage);
                IsLabelColorButtonVisible = CanShowLabelColorButton(_selectedGraphic);
                IsValveCoverageButtonVisible = CheckIfSelectedPartCanHaveValveCoverage(_selectedGraphic);
                IsAddAreaButtonVisible = CanGraphicHaveAdditionalArea(_selectedGraphic);
                IsSymbologyButtonVisible = CheckShowSymbologyButton(_selectedGraphic);

                RaisePropertyChanged(() => this.SelectedGraphic);
            }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// True only for polygon features or polygon attached geometries; points, lines, labels,
        /// other graphic types and null give false.
        /// </summary>
        public bool CanGraphicHaveAdditionalArea(Graphic part)
        {
            if (part is SpatialFeatureGraphic && ((SpatialFeatureGraphic)part).SpatialFeature.FeatureType.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polygon)
            {
                return true;
            }

            AttachedGeometryGraphic geometryPart = part as AttachedGeometryGraphic;
            if (geometryPart != null && geometryPart.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polygon)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Finds the feature's label in the labels layer of its containing layer, by feature key,
        /// and opens the attributes editor with both; the label lookup is used without a null
        /// check, so the containing layer must hold a label for the feature.
        /// </summary>
        public void ShowAttributes(SpatialFeatureGraphic spatialFeatureGraphic)
        {
            if (spatialFeatureGraphic == null)
            {
                ErrorLogger.Warn("Cannot show attributes for a NULL partGraphic");
                return;
            }

            MultiLayer containingLayer = LayerManager.GetLayer(spatialFeatureGraphic.LayerId);
            LabelGraphic labelGraphic = containingLayer.LabelsLayer.FindGraphic(spatialFeatureGraphic.SpatialFeature.Key);
            ShowAttributes(spatialFeatureGraphic.SpatialFeature, labelGraphic.FeatureLabel);
        }

        /// <summary>
        /// Rebuilds the map from scratch. It clears all layers, adds the basemaps, then adds one
        /// part layer per feature type in ascending CatalogId order, and finally switches to Pan
        /// through the property, which skips the editor setup that SetMapMode would do. A project
        /// without object layers opens the address search tab.
        /// </summary>
        public void LoadMapLayers()
        {
            _map.Layers.Clear();

            LoadBasemapLayers();
            // Feature types are read from the kernel's current project, not from _projectStorage.
            List<SpatialFeatureType> featureTypes = new List<SpatialFeatureType>(App.Kernel.Get<ProjectManager>().CurrentProject.Storage.GetFeatureLayerList());
            featureTypes.Sort((a, b) => a.CatalogId.CompareTo(b.CatalogId));
            foreach (var featureType in featureTypes)
            {
                AddPartLayer(featureType, featureType.GeometryType);
            }

            MapMode = MapMode.Pan;

            if (LayerManager.ObjectLayers == null || LayerManager.ObjectLayers.Count == 0)
            {
                AddressLookupViewModel.ShowTab = true;
            }
        }

        /// <summary>
        /// Each attached-geometry layer of the part layer is wrapped in its own MultiLayer and
        /// registered before the part layer itself; the cast to SpatialFeatureLayer is unchecked,
        /// so LayerFactory must return a spatial feature layer here.
        /// </summary>
        private void AddPartLayer(SpatialFeatureType partType, ESRI.ArcGIS.Mobile.Geometries.GeometryType geometryType)
        {
            var partLayer = LayerFactory.GetFeaturesLayer(partType.LayerKey, geometryType, false);

            foreach (var agLayer in ((SpatialFeatureLayer)partLayer.FeaturesLayer).AttachedGeometryLayers)
            {
                var multiLayer = new MultiLayer(agLayer);
                LayerManager.AddMultiLayer(multiLayer);
            }

            LayerManager.AddMultiLayer(partLayer);
        }

        /// <summary>
        /// Loads nothing when offline. When online, the ArcGIS Online layers are added in every
        /// case, and Bing layers are added for qualifying licences that have a key. The active
        /// basemap is then the layer whose ID matches the stored ActiveBasemap setting, else the
        /// World Imagery layer; if neither exists, none is set.
        /// </summary>
        private void LoadBasemapLayers()
        {
            if (ConnectionStatus.InternetConnectionActive)
            {
                var licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);
                // Enterprise qualifies in any licence state, ProPlus only when the state is Valid;
                // any other level, or ProPlus in a state other than Valid, skips Bing without a
                // message.
                if ((licenseProvision.LicenseState == LicenseState.Valid && licenseProvision.License.ProductLevel == AspectProductLevel.ProPlus) ||
                    licenseProvision.License.ProductLevel == AspectProductLevel.Enterprise)
                {
                    if (string.IsNullOrEmpty(licenseProvision.License.BingImageryKey))
                    {
                        var message =
                            new DialogMessage("The Bing imagery key for this license was not found. Bing layers will not be loaded.", null)
                            {
                                Button = MessageBoxButton.OK
                            };
                        // Sent through the MVVM Light messenger with the NotifyUser token; loading
                        // then continues with the ArcGIS Online layers.
                        Messenger.Default.Send(message, Notifications.NotifyUser);
                    }
                    else
                    {
                        LoadBingLayers(licenseProvision.License.BingImageryKey);
                    }
                }
                LoadArcGisOnlineLayers();

                {
                    /// IMPROVEMENT - [FEATURE][ENHANCEMENT] 
                    /// Convert the string literals ( xml element names in this case ) into settings that can be 
                    /// handled by a strongly typed class
                    /// Description - Currently this uses the statically stored layer name and xml element names these settings
                    /// should be aggregated on a settings class that can be used / controlled via both settings UI ( not yet defined )
                    /// and from the code behind
                    var activeBasemap = ProjectStorage.GetSetting<string>("ActiveBasemap", a => a);

                    // The first basemap whose ID equals the stored setting wins and the method
                    // returns; an empty or unmatched setting falls through to the World Imagery
                    // search.
                    if (!string.IsNullOrEmpty(activeBasemap))
                    {
                        foreach (TiledMapServiceLayer layer in LayerManager.BasemapLayers)
                            if (layer.ID.Equals(activeBasemap))
                            {
                                LayerManager.ActiveBasemapLayer = layer;
                                return;
                            }
                    }

                    //read public string to find active layer or use world imagery
                    foreach (TiledMapServiceLayer layer in LayerManager.BasemapLayers)
                    {
                        // Only ArcGIS tiled service layers have a Url to compare, so this fallback
                        // skips the Bing layers.
                        var arcGisTiledMapServiceLayer = layer as ArcGISTiledMapServiceLayer;
                        if (arcGisTiledMapServiceLayer != null)
                            if (arcGisTiledMapServiceLayer.Url.Equals(BasemapUrl.WorldImagery))
                            {
                                LayerManager.ActiveBasemapLayer = layer;
                                return;
                            }
                    }

                }
            }
        }

        /// <summary>
        /// Adds aerial, road and aerial-with-labels Bing layers; each starts hidden and logs its
        /// own initialization failure.
        /// </summary>
        private void LoadBingLayers(string key)
        {
            var arielLayer = LayerFactory.GetBingMapLayer(ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.Aerial, key);
            arielLayer.InitializationFailed += OnLayerInitializationFailed;
            arielLayer.Visible = false;
            LayerManager.AddBasemapLayer(arielLayer);

            var streetLayer = LayerFactory.GetBingMapLayer(ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.Road, key);
            streetLayer.InitializationFailed += OnLayerInitializationFailed;
            streetLayer.Visible = false;
            LayerManager.AddBasemapLayer(streetLayer);

            var hybridLayer = LayerFactory.GetBingMapLayer(ESRI.ArcGIS.Client.Bing.TileLayer.LayerType.AerialWithLabels, key);
            hybridLayer.InitializationFailed += OnLayerInitializationFailed;
            hybridLayer.Visible = false;
            LayerManager.AddBasemapLayer(hybridLayer);
        }

        /// <summary>
        /// Adds World Imagery, Street and Topography layers from ArcGIS Online; each ends up hidden
        /// and logs its own initialization failure.
        /// </summary>
        private void LoadArcGisOnlineLayers()
        {
            var imageryLayer = LayerFactory.GetArcGISOnlineLayer(BasemapImagery.WorldImagery);
            imageryLayer.InitializationFailed += OnLayerInitializationFailed;
            imageryLayer.Visible = false;
            LayerManager.AddBasemapLayer(imageryLayer);

            var streetLayer = LayerFactory.GetArcGISOnlineLayer(BasemapImagery.Street);
            streetLayer.InitializationFailed += OnLayerInitializationFailed;
            LayerManager.AddBasemapLayer(streetLayer);
            streetLayer.Visible = false;

            var topographyLayer = LayerFactory.GetArcGISOnlineLayer(BasemapImagery.Topography);
            topographyLayer.InitializationFailed += OnLayerInitializationFailed;
            LayerManager.AddBasemapLayer(topographyLayer);
            topographyLayer.Visible = false;
        }

        /// <summary>
        /// Logs the layer's InitializationFailure; a sender that is not a Layer is ignored.
        /// </summary>
        private void OnLayerInitializationFailed(object sender, EventArgs e)
        {
            var layer = sender as Layer;
            if (layer == null)
            {
                return;
            }

            ErrorLogger.Error(layer.InitializationFailure.Message, layer.InitializationFailure);
        }

        /// <summary>
        /// Raised from OnLightboxHide when the report lightbox closes with a successful result, and
        /// carries the ReportInfo it produced.
        /// </summary>
        public event EventHandler<GenerateReportEventArgs> GenerateReport;

        #endregion

        /// <summary>
        /// Eligible only when the storage is open and the graphic is a point feature whose type
        /// name contains Valve (case-sensitive) but not box (any case) and that has no Coverage
        /// geometry yet. Example: a point type named Gate Valve with no coverage gives true, Valve
        /// Box gives false, and a valve that already has a coverage is refused.
        /// </summary>
        public bool CheckIfSelectedPartCanHaveValveCoverage(Graphic selectedPartGraphic)
        {
            var spatialFeatureGraphic = selectedPartGraphic as SpatialFeatureGraphic;
            if (spatialFeatureGraphic == null)
            {
                return false;
            }

            if (_projectStorageContainer.IsOpen == false) return false;

            var graphic = (SpatialFeatureGraphic)selectedPartGraphic;
            bool result;
            if (graphic.SpatialFeature.FeatureType.Name.Contains("Valve") && !graphic.SpatialFeature.FeatureType.Name.ToLower().Contains("box") &&
                graphic.SpatialFeature.FeatureType.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point)
            {
                GeometryAttribute geometryAttribute = graphic.SpatialFeature.GetDataTag<GeometryAttribute>(ProjectStorage, "Coverage");
                if (geometryAttribute == null || geometryAttribute.Value == null)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            else
            {
                result = false;
            }
            return result;
        }

        /// <summary>
        /// True from ChangeToAddAreaMode until OnAddAreaEditCompleted; while true it blocks
        /// edit-mode toggling and makes CancelCurrentEdit end the area session.
        /// </summary>
        public bool InAddAreaMode { get; private set; }

        /// <summary>
        /// Passed to the report lightbox and then cleared; it starts true, and within this class
        /// only ShowReportLightbox resets it to false.
        /// </summary>
        public bool ReportHasChanges { get; set; }

        public ICommand GenerateReportCommand
        {
            // The ScaleLine parameter is passed on to the report lightbox.
            get { return _generateReportCommand ?? (_generateReportCommand = new RelayCommand<ScaleLine>(ShowReportLightbox, CanShowReportLightbox)); }
        }

        public ICommand UndoCommand
        {
            // Undo and redo both require an enabled ribbon and a tracker able to step in that
            // direction.
            get { return _undoCommand ?? (_undoCommand = new RelayCommand(() => EditTracker.Undo(), CanUndo)); }
        }

        public ICommand RedoCommand
        {
            get { return _redoCommand ?? (_redoCommand = new RelayCommand(() => EditTracker.Redo(), () => IsRibbonEnabled && EditTracker.CanRedo)); }
        }

        /// <summary>
        /// Kept for its IsOpen flag, which both valve-coverage paths check before reading feature
        /// data.
        /// </summary>
        private readonly IDataContainer<ProjectStorage> _projectStorageContainer;
        private Brush _scalebarColor;

        /// <summary>
        /// ShowReportLightbox switches it to black, and OnLightboxHide restores white whenever any
        /// lightbox closes.
        /// </summary>
        public Brush ScalebarColor
        {
            get { return _scalebarColor; }
            set
            {
                _scalebarColor = value;
                RaisePropertyChanged(() => this.ScalebarColor);
            }
        }

        #region Remove All Filters Command
        private ICommand _removeAllFiltersCommand;
        private string _mouseMapCoordinates;
        private ICommand _mouseMoveCommand;
        private ICommand _initializeMapCommand;
        /// <summary>
        /// Web Mercator to WGS84 converter built in the constructor and used only for the pointer
        /// coordinate text.
        /// </summary>
        private ESRI.ArcGIS.Mobile.SpatialReferences.SpatialReferenceConverter _wgs84Converter;
        private GalaSoft.MvvmLight.Command.RelayCommand _showImportKmlLightBoxCommand;

        public ICommand RemoveAllFiltersCommand
        {
            get { return _removeAllFiltersCommand ?? (_removeAllFiltersCommand = new RelayCommand(RemoveAllFilters, CanRemoveAllFilters)); }
        }

        private bool CanRemoveAllFilters()
        {
            // Enables the command only while some layer has a filter.
            return LayerManager.HasLayerFilters;
        }

        private void RemoveAllFilters()
        {
            // Asks for confirmation with a Yes/No box; any answer but Yes leaves the filters in
            // place.
            MessageBoxResult result = MessageBox.Show("Remove the filters from ALL layers?", Properties.Resources.ProductName, MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (result == MessageBoxResult.Yes)
            {
                LayerManager.RemoveAllFilters();
            }
        }
        #endregion

        /// <summary>
        /// False while the ribbon is disabled or when the tracker has nothing to undo.
        /// </summary>
        private bool CanUndo()
        {
            if (!IsRibbonEnabled)
            {
                return false;
            }

            if (EditTracker.CanUndo == false)
            {
                return false;
            }

            return true;
        }

        #region Report
        private bool CanShowReportLightbox(ScaleLine scaleBar)
        {
            // Requires only that the object-layer list exists, even if empty; the licence and
            // editing checks happen when the command runs.
            if (LayerManager.ObjectLayers == null)
                return false;
            return true;
        }

        /// <summary>
        /// A free or missing licence gets the free-version lightbox. Otherwise, with editing on,
        /// the user is asked to stop editing first. With editing off, the report lightbox opens
        /// with the current map, layers, storage and scale bar, and ReportHasChanges is cleared, so
        /// the next report is told nothing changed unless something sets it again.
        /// </summary>
        private void ShowReportLightbox(ScaleLine scaleBar)
        {
            AspectLicense license = _licenseProvider.GetStoredLicense();
            if (license == null || license.ProductLevel == AspectProductLevel.Free)
            {
                ShowLightbox(Lightboxes.FreeVersionOnlyLightbox, FreeVersionMessageViewModel.GetLightboxBundle("Report generation not available in the free version of Aspect.  To use this feature activate the software by updating the serial number on the about screen found on the main menu."));
            }
            else
            {
                ScalebarColor = Brushes.Black;
                if (EditingEnabled)
                {
                    MessageBox.Show("Please stop the editing before creating a report", Properties.Resources.ProductName, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                }
                else
                {
                    ShowLightbox(Lightboxes.GenerateReport, GenerateReportViewModel.GetLightboxBundle(Map, LayerManager, ReportHasChanges, ProjectStorage, CatalogManager, scaleBar));
                    ReportHasChanges = false;
                }
            }
        }
        #endregion

        /// <summary>
        /// Add, AddArea and AddCoverage are never returned to; Select is applied instead, unforced,
        /// so if Select is already current it only starts a new editor selection. Any other
        /// previous mode is re-applied unforced. Example: Pan, then Add, then ResetMapMode goes
        /// back to Pan.
        /// </summary>
        public void ResetMapMode()
        {
            if (_previousMapMode == SELVEREN.Aspect.Desktop.ViewModels.MapMode.Add || _previousMapMode == SELVEREN.Aspect.Desktop.ViewModels.MapMode.AddArea || _previousMapMode == SELVEREN.Aspect.Desktop.ViewModels.MapMode.AddCoverage)
                SetMapMode(SELVEREN.Aspect.Desktop.ViewModels.MapMode.Select, false);
            else
                SetMapMode(_previousMapMode);
        }


        #region Label Color Editing
        private void ShowLabelColorLightbox()
        {
            // Passes the selection, the tracker and the layer manager so the lightbox can record
            // the colour change as an edit.
            ShowLightbox(Lightboxes.LabelColor, LabelColorViewModel.GetLightboxBundle(SelectedGraphic, _editTracker, LayerManager));
        }
        #endregion

        #region Can Execute Methods
        private bool CanDeleteSelected()
        {
            if (IsRibbonEnabled == false)
            {
                return false;
            }

            // With one selected graphic that is a LabelGraphic, deletion is disabled; once that
            // label is selected together with another graphic, it passes.
            bool layeredSelected = EditingEnabled && LayerManager.SelectedGraphics != null && LayerManager.SelectedGraphics.Count > 0;

            if (!layeredSelected)
            {
                return false;
            }

            if (LayerManager.TotalSelectedGraphics == 1 && SelectedGraphic is SELVEREN.Aspect.Desktop.ArcGIS.LabelGraphic)
            {
                return false;
            }

            return true;
        }
        #endregion

        #region Delete Selected
        /// <summary>
        /// Snapshots the editor's layer IDs, runs the delete against a copy that has no label
        /// layers, then restores the snapshot whether or not the delete could run.
        /// </summary>
        private void DeleteSelected()
        {
            List<string> tempIds = Editor.LayerIDs.ToList();

            /// IMPROVEMENT - [FEATURE][ENHANCEMENT]
            /// Create a document describing editing and why label editing is not required
            /// Description - We had to reset the LayerIDs collection because when the text layer contains only a single symbol
            /// ( which it should after new badge work ) the Editor is getting a false positive and is expecting symbology to be
            /// rendered and thus becomes unable to delete the selected graphic. The best way to handle this would because to
            /// not allow label layer editing. It does not make sense to allow a user to edit the text head attributes by
            /// moving it etc.
            List<string> list = Editor.LayerIDs.ToList();
            // Removes any layer ID that contains the label-layer prefix anywhere, not only at the
            // start.
            list.RemoveAll(layerId => layerId.Contains(LabelsLayer.LabelLayerPrefix));
            Editor.LayerIDs = list;

            if (Editor.DeleteSelected.CanExecute(null))
            {
                Editor.DeleteSelected.Execute(null);
            }
            else
            {
                ErrorLogger.Error("Failed to delete selected graphics");
            }

            Editor.LayerIDs = tempIds;
        }
        #endregion

        #region Symbology Editing

        /// <summary>
        /// Opens no lightbox itself; it sets IsSymbologyLightBoxVisible on the layer manager's
        /// selected symbol settings, or logs an error when there are none.
        /// </summary>
        private void ShowSymbologyLightBox()
        {
            if (LayerManager.SelectedSymbolSettings != null)
            {
                LayerManager.SelectedSymbolSettings.IsSymbologyLightBoxVisible = true;
            }
            else
            {
                ErrorLogger.Error("Failed to show symbology lightbox because there were no seleted symbol settings in the layer manager");
            }
        }
        #endregion

        #region Export Methods
        private bool CanExportProject(string selected)
        {
            // Disabled when there are no object layers; otherwise it follows the ribbon state.
            if (LayerManager.ObjectLayers == null || LayerManager.ObjectLayers.Count == 0)
            {
                return false;
            }

            return IsRibbonEnabled;
        }

        /// <summary>
        /// KML export skips the licence check; every other choice requires a licence that is not
        /// Free and otherwise shows the free-version lightbox. Visible part names and coverages are
        /// gathered once and handed to the export lightbox for shape, KML, CSV and image exports.
        /// The geodatabase export gathers them again in StartGdbExporterApp and runs an external
        /// program. An unknown string does nothing.
        /// </summary>
        private void ExportProject(string selected)
        {
            if (selected != KML_FILE)
            {
                AspectLicense serialFile = _licenseProvider.GetStoredLicense();
                if (serialFile == null || serialFile.ProductLevel == AspectProductLevel.Free)
                {
                    ShowLightbox(Lightboxes.FreeVersionOnlyLightbox);
                    return;
                }
            }

            List<string> visiblePartTypeNames;
            List<string> visibleCoverages;
            GetVisiblePartData(out visiblePartTypeNames, out visibleCoverages);

            switch (selected)
            {
                case SHAPE_FILE:
                    {
                        ShowLightbox(Lightboxes.ExportProjectLightbox, ExportProjectViewModel.GetLightboxBundle(ExportFileType.Shape, visiblePartTypeNames, visibleCoverages));
                        break;
                    }
                case KML_FILE:
                    {
                        ShowLightbox(Lightboxes.ExportProjectLightbox, ExportProjectViewModel.GetLightboxBundle(ExportFileType.Kml, visiblePartTypeNames, visibleCoverages));
                        break;
                    }
                case CSV_FILE:
                    {
                        ShowLightbox(Lightboxes.ExportProjectLightbox, ExportProjectViewModel.GetLightboxBundle(ExportFileType.Csv, visiblePartTypeNames, visibleCoverages));
                        break;
                    }
                case GDB_FILE:
                    {
                        ErrorLogger.Debug("Setting up GDB export");
                        StartGdbExporterApp();
                        break;
                    }
                case IMAGE_EXPORT:
                    {
                        ShowLightbox(Lightboxes.ExportProjectLightbox, ExportProjectViewModel.GetLightboxBundle(ExportFileType.Images, visiblePartTypeNames, visibleCoverages));
                        break;
                    }
                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// The ribbon is disabled for the whole export. The visible lists are serialized to the
        /// paths GdbExporter provides, then a BackgroundWorker launches the external exporter so
        /// the UI thread is not blocked while waiting. OnGdbExporterAppClosed re-enables the
        /// ribbon; if anything before RunWorkerAsync throws, the catch re-enables it instead.
        /// </summary>
        private void StartGdbExporterApp()
        {
            try
            {
                IsRibbonEnabled = false;
                List<string> visiblePartTypeNames;
                List<string> visibleCoverages;
                GetVisiblePartData(out visiblePartTypeNames, out visibleCoverages);
                ErrorLogger.Debug("Saving visible part data");
                // Both files are written before the worker starts, so they are in place when the
                // exporter is launched.
                ListSerializer.Serialize(visiblePartTypeNames, GdbExporter.GetVisiblePartTypesPath());
                ListSerializer.Serialize(visibleCoverages, GdbExporter.GetVisibleCoveragespath());

                //Start a new thread to start the export app.
                BackgroundWorker worker = new BackgroundWorker();
                worker.DoWork += new DoWorkEventHandler(StartGdbExporterApp);
                worker.RunWorkerCompleted += OnGdbExporterAppClosed;
                ErrorLogger.Debug("Starting Geodatabase thread");
                worker.RunWorkerAsync();
            }
            catch (Exception ex)
            {
                ErrorLogger.Error("GDB export failed: " + ex.Message, ex);
                IsRibbonEnabled = true;
            }
        }

        /// <summary>
        /// Runs when the worker finishes, whether the exporter ran or failed to start, because
        /// DoWork catches its own exceptions.
        /// </summary>
        private void OnGdbExporterAppClosed(object sender, RunWorkerCompletedEventArgs e)
        {
            IsRibbonEnabled = true;
        }

        /// <summary>
        /// Runs on the worker thread: it starts GdbExporter.exe from the running directory with the
        /// quoted project name, the project id and the quoted project directory. Example: a project
        /// named My Plan with id 42 under C:\Projects gives the arguments "My Plan" 42
        /// "C:\Projects".
        /// </summary>
        private void StartGdbExporterApp(object sender, DoWorkEventArgs e)
        {
            try
            {
                ProjectManager projectManager = App.Kernel.Get<ProjectManager>();
                IProjectStorage projectStorage = projectManager.CurrentProject.Storage;
                ProjectInfo info = projectStorage.GetProjectInfo();

                string projectDirectory = Path.GetDirectoryName(projectManager.CurrentProject.Path);
                ProcessStartInfo startInfo = new ProcessStartInfo
                {
                    FileName = Path.Combine(Locations.RunningDirectory, "GdbExporter.exe"),
                    Arguments = QuoteArgument(info.Name) + " " + info.Id + " " + QuoteArgument(projectDirectory)
                };
                ErrorLogger.Debug("Starting Geodatabase export app from: " + startInfo.FileName);
                var process = Process.Start(startInfo);
                // WaitForExit keeps the worker busy until the exporter ends, which delays
                // RunWorkerCompleted and the return of the ribbon.
                process.WaitForExit();
            }
            catch (Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                MessageBox.Show(ex.Message, "Failed to start export");
            }
        }

        /// <summary>
        /// Quotes one argument for a Windows command line: backslashes in front of a double quote
        /// are doubled and the quote is escaped, and trailing backslashes are doubled so the
        /// closing quote is not escaped. Null or empty gives a bare pair of quotes.
        /// </summary>
        private static string QuoteArgument(string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return "\"\"";
            }

            // Example: a\"b matches one backslash plus a quote and becomes a\\\"b, and say "hi"
            // becomes say \"hi\".
            string escaped = Regex.Replace(value, @"(\\*)""", @"$1$1\""");
            // Example: C:\Dir\ becomes C:\Dir\\ before wrapping, giving "C:\Dir\\", which parses
            // back to C:\Dir\.
            escaped = Regex.Replace(escaped, @"(\\+)$", @"$1$1");
            return "\"" + escaped + "\"";
        }

        /// <summary>
        /// Gets the names of Part Graphic types that are visible and of the visible coverages.
        /// </summary>
        private void GetVisiblePartData(out List<string> visiblePartTypeNames, out List<string> visibleCoverages)
        {
            // Reads part types from the kernel's current project. A type counts as visible when
            // its layer exists and shows features. For each valve type (valve in any case, without
            // box), its name is added once per visible object layer whose name contains the type
            // name and the word coverage, so the same name can appear more than once.
            ProjectManager projectManager = App.Kernel.Get<ProjectManager>();
            IProjectStorage projectStorage = projectManager.CurrentProject.Storage;

            IList<SpatialFeatureType> partTypeList = projectStorage.GetFeatureLayerList();
            List<SpatialFeatureType> visiblePartTypes = new List<SpatialFeatureType>();
            visibleCoverages = new List<string>();

            foreach (SpatialFeatureType partType in partTypeList)
            {
                if (IsPartTypeVisible(partType.LayerKey))
                {
                    visiblePartTypes.Add(partType);
                }
                if (partType.Name.ToLower().Contains("valve") && !partType.Name.ToLower().Contains("box"))
                {
                    visibleCoverages.AddRange(LayerManager.ObjectLayers.Where(
                            layer =>
                            layer.LayerName.Contains(partType.Name) && layer.FeaturesVisible == true &&
                            layer.LayerName.ToLower().Contains("coverage")).Select(layer => partType.Name));
                }

            }

            visiblePartTypeNames = visiblePartTypes.Select(partType => partType.Name).ToList();
        }

        public bool IsPartTypeVisible(LayerKey layerKey)
        {
            // An unknown layer key counts as not visible.
            MultiLayer layer = LayerManager.GetLayer(layerKey);
            return (layer != null && layer.FeaturesVisible);
        }
        #endregion


        private void DisableLabelColorEdit()
        {
            // Once cleared, selection-driven colour changes no longer save to the graphic.
            _editingLabelColor = false;
        }

        private bool CanEnableLabelEditing()
        {
            // Requires editing on and some selection; the kind of graphic is not checked here.
            if (EditingEnabled == false)
            {
                return false;
            }

            if (SelectedGraphic == null)
            {
                return false;
            }

            return true;
        }

        private void EnableLabelColorEditing()
        {
            _editingLabelColor = true;
        }

        private bool CanShowAttributes(object selectedGraphic)
        {
            // Feature and attached-geometry graphics enable the command; labels, other graphics
            // and null do not.
            if (selectedGraphic == null) return false;

            if (selectedGraphic is SpatialFeatureGraphic) return true;

            if (selectedGraphic is AttachedGeometryGraphic) return true;

            return false;
        }

        #region ShowPartBrowser
        private bool CanShowPartBrowser()
        {
            // Requires editing on, Add mode, and a browser that is not already showing.
            return EditingEnabled && (this.MapMode == SELVEREN.Aspect.Desktop.ViewModels.MapMode.Add && PartBrowser.BrowserVisible == false);
        }

        private void ShowPartBrowser()
        {
            // Returns the browser to its starting page before showing it.
            PartBrowser.GoToStart();
            PartBrowser.BrowserVisible = true;
        }
        #endregion

        /// <summary>
        /// A free or missing licence gets the free-version lightbox; otherwise the CAD import
        /// lightbox opens with the layer manager and the licence provider.
        /// </summary>
        private void ShowImportCadLightBox()
        {
            AspectLicense license = _licenseProvider.GetStoredLicense();
            if (license == null || license.ProductLevel == AspectProductLevel.Free)
            {
                ShowLightbox(Lightboxes.FreeVersionOnlyLightbox);
            }
            else
            {
                ShowLightbox(Lightboxes.ImportCad, CadImportViewModel.GetLightboxBundle(LayerManager, _licenseProvider));
            }
        }

        /// <summary>
        /// Returns true for a valid ProPlus licence, any Enterprise licence and any Free licence;
        /// other levels, ProPlus in a state other than Valid, and a null provider give false.
        /// Enabling it for Free lets ShowImportCadLightBox show the free-version lightbox.
        /// </summary>
        private bool CanShowImportLightBox()
        {
            if (_licenseProvider != null)
            {
                var licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);

                if ((licenseProvision.LicenseState == LicenseState.Valid && licenseProvision.License.ProductLevel == AspectProductLevel.ProPlus) ||
                    licenseProvision.License.ProductLevel == AspectProductLevel.Enterprise)
                {
                    return true;
                }
                else if (licenseProvision.License.ProductLevel == AspectProductLevel.Free)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// A free or missing licence gets the free-version lightbox; otherwise the file import
        /// lightbox opens with the layer manager and the native map.
        /// </summary>
        private void ShowImportKmlLightBox()
        {
            AspectLicense license = _licenseProvider.GetStoredLicense();
            if (license == null || license.ProductLevel == AspectProductLevel.Free)
            {
                ShowLightbox(Lightboxes.FreeVersionOnlyLightbox);
            }
            else
            {
                ShowLightbox(Lightboxes.ImportFile,
                        ImportFileViewModel.CreateLightboxBundle(LayerManager, _map.GetNativeMap()));
            }
        }

        private bool CanShowImportKmlLightBox()
        {
            return true;
        }

        private void ZoomToLayer(MultiLayer multiLayer)
        {
            // A null layer, or a layer without a full extent, is ignored; otherwise the extent is
            // padded by GetMinimumExtent before zooming.
            if (multiLayer == null || multiLayer.FullExtent == null) return;

            var minimumExtent = GetMinimumExtent(multiLayer.FullExtent);
            SetMapExtent(minimumExtent);
        }

        private void ZoomToProjectExtent()
        {
            // Prefers the features extent and falls back to the basemap extent when there is none;
            // with neither, there is nothing to zoom to.
            Envelope extent = LayerManager.FeaturesExtent ?? LayerManager.BasemapExtent;

            if (extent == null) return;

            extent = GetMinimumExtent(extent);

            if (extent != null)
            {
                SetMapExtent(extent);
            }
        }

        private static Envelope GetMinimumExtent(Envelope extent)
        {
            // A zero width or height, as for a single point, returns the envelope grown by 25 on
            // every side and skips the final 1.3 scale: a point at (100, 200) gives X 75 to 125
            // and Y 175 to 225.
            if (Math.Abs(extent.Width - (0)) < double.Epsilon ||
                Math.Abs(extent.Height - (0)) < double.Epsilon)
            {
                extent = new Envelope(extent.XMin - MIN_EXTENT_SPAN / 2,
                                             extent.YMin - MIN_EXTENT_SPAN / 2,
                                             extent.XMax + MIN_EXTENT_SPAN / 2,
                                             extent.YMax + MIN_EXTENT_SPAN / 2);
                return extent;
            }


            // Each axis under 50 is expanded about its centre to exactly 50, and only that axis's
            // coordinates are taken from the expanded envelope; the result is then scaled by 1.3.
            // Example: 20 by 80 becomes 50 by 80, then 65 by 104. These assignments change the
            // envelope passed in, not a copy.
            if (extent.Width < MIN_EXTENT_SPAN)
            {
                // The factor is the target span over the current span: a width of 20 gives 2.5.
                double factor = MIN_EXTENT_SPAN / extent.Extent.Width;
                var expanded = extent.Expand(factor);
                extent.XMin = expanded.XMin;
                extent.XMax = expanded.XMax;
            }
            if (extent.Height < MIN_EXTENT_SPAN)
            {
                double factor = MIN_EXTENT_SPAN / extent.Extent.Height;
                var expanded = extent.Expand(factor);
                extent.YMin = expanded.YMin;
                extent.YMax = expanded.YMax;
            }

            extent = extent.Expand(EXTENT_RESIZE_FACTOR);
            return extent;
        }

        /// <summary>
        /// Each CanExecute query made while edits are pending but editing is off writes the error
        /// again.
        /// </summary>
        private bool CanSaveEdits()
        {
            if (EditTracker.IsDirty)
            {
                if (EditingEnabled)
                {
                    return true;
                }

                ErrorLogger.Error("There are edits to be saved but editing is not enabled");
            }

            return false;
        }

        private void SaveEdits()
        {
            // Commits through the tracker; this method leaves EditingEnabled unchanged.
            EditTracker.CommitEdits();
        }

        #region Mode Management
        private bool CanToggleEditMode()
        {
            // Editing cannot be toggled mid-way through an area or coverage session, or while a
            // lightbox has disabled the ribbon.
            if (InAddAreaMode)
            {
                return false;
            }

            if (InValveCoverageMode)
            {
                return false;
            }

            if (IsRibbonEnabled == false)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Leaving edit mode with unsaved edits asks Yes, No or Cancel: Cancel keeps editing on
        /// with the edits intact, No discards them and Yes commits them, and the tracker is cleaned
        /// up before the flag flips. Entering edit mode only flips the flag. After editing is
        /// turned off, ResetMapMode returns to the previous mode, or to Select when that mode was
        /// an add-type mode.
        /// </summary>
        private void ToggleEditMode()
        {
            if (EditingEnabled)
            {
                if (EditTracker.IsDirty)
                {
                    var result = MessageBox.Show("There are unsaved edits. Would you like to save them now?",
                                                 "Unsaved Edits",
                                                 MessageBoxButton.YesNoCancel,
                                                    MessageBoxImage.Question);
                    if (result == MessageBoxResult.Cancel)
                    {
                        return;
                    }
                    if (result == MessageBoxResult.No)
                    {
                        EditTracker.CancelEdits();
                        EditTracker.Cleanup();
                    }
                    if (result == MessageBoxResult.Yes)
                    {
                        EditTracker.CommitEdits();
                        // EditTracker.Cleanup() is called as an edit complete action when edits are committed
                        EditTracker.Cleanup();
                    }
                }
                else
                {
                    EditTracker.Cleanup();
                }
            }

            EditingEnabled = !EditingEnabled;

            if (EditingEnabled == false)
            {
                // set map mode to pan so we are not doing anything dangerous
                ResetMapMode();
            }
        }
        #endregion
        #endregion
        #region Initialize
        /// <summary>
        /// May run only once; a second call throws. It stores the layer manager and the tracker,
        /// subscribes to edit-layer changes, selection changes and graphic clicks, routes the
        /// tracker's ShowAttributes requests to the attributes lightbox, and gives the basemap view
        /// model the same layer manager.
        /// </summary>
        public void Initialize(MultiLayerManager multiLayerManager, EditsTracker editsTracker)
        {
            if (_isInitialized)
            {
                throw new InvalidOperationException("This view model has already been initialized and cannot be re-initialized.  Create a new view model or fix the logic.");
            }

            _isInitialized = true;
            if (multiLayerManager == null)
            {
                throw new ArgumentNullException("multiLayerManager");
            }

            if (editsTracker == null)
            {
                throw new ArgumentNullException("editsTracker");
            }

            _layerManager = multiLayerManager;
            // While in Edit mode, a change to the edit-enabled layers re-runs vertex editing.
            LayerManager.EditEnabledLayers.CollectionChanged += OnEditEnabledLayersCollectionChanged;

            LayerManager.SelectedPartChanged += OnSelectedPartChanged;
            LayerManager.GraphicRightClick += OnGraphicRightClick;
            LayerManager.GraphicLeftClick += OnGraphicLeftMouseDown;
            _editTracker = editsTracker;
            EditTracker.ShowAttributes += ShowAttributes;
            BaseMap.LayerManager = LayerManager;
        }
        
        private void ThrowIfNotInitialized()
        {
            // Guards LayerManager and EditTracker so that use before Initialize fails with a clear
            // message instead of a null reference.
            if (_isInitialized == false)
            {
                throw new InvalidOperationException("Must initialize the view model before using it");
            }
        }

        private bool CheckShowSymbologyButton(Graphic selectedGraphic)
        {
            // Only attached-geometry graphics show the symbology button; unlike
            // CanShowSymbologyLightBox this ignores editing, so the button can be visible while
            // its command is disabled.
            return selectedGraphic is AttachedGeometryGraphic;
        }

        internal bool CanShowSymbologyLightBox()
        {
            bool hasAttachedGeometry = SelectedGraphic is AttachedGeometryGraphic;

            return hasAttachedGeometry && EditingEnabled;
        }

        /// <summary>
        /// False whenever editing is off; otherwise true for label, feature and attached-geometry
        /// graphics and false for anything else, including null.
        /// </summary>
        internal bool CanShowLabelColorButton(Graphic selectedGraphic)
        {
            if (EditingEnabled == false)
            {
                return false;
            }

            if (selectedGraphic is LabelGraphic)
            {
                return true;
            }
            if (selectedGraphic is SpatialFeatureGraphic)
            {
                return true;
            }
            if (selectedGraphic is AttachedGeometryGraphic)
            {
                return true;
            }

            return false;
        }

        #endregion
        /// <summary>
        /// On draw complete in client zoom-in mode, zoom the map in to the area that was drawn. On draw complete in client zoom-out mode, zoom the map out.
        /// </summary>
        /// <param name="sender">ignored</param>
        /// <param name="e">contains the geometry of the drawn shape</param>
        private void OnClientDrawCompleted(object sender, DrawEventArgs e)
        {
            // Geometry that is not an envelope is ignored, and so is any mode other than ZoomIn or
            // ZoomOut; ZoomIn zooms straight to the drawn rectangle.
            var zoomExtent = e.Geometry as Envelope;
            if (zoomExtent != null)
            {
                switch (MapMode)
                {
                    case MapMode.ZoomIn:
                        SetMapExtent(zoomExtent);
                        break;
                    case MapMode.ZoomOut:
                        SetMapExtent(GetZoomOutExtent(zoomExtent));
                        break;
                }
            }
        }

        /// <summary>
        /// Zooms out, centred on the drawn box, by the factor by which the box is smaller than the
        /// view, using the axis on which the box is relatively wider. Example: a 1000 by 500 view
        /// (ratio 2) and a 400 by 100 box (ratio 4) take the width branch, and the ratio of 2.5
        /// gives a new width of 2500. The result has zero height on that branch and zero width on
        /// the other.
        /// </summary>
        private Envelope GetZoomOutExtent(Envelope selectedExtent)
        {
            var map = _map;
            var currentExtent = map.Extent;
            var center = selectedExtent.GetCenter();
            var currentRatio = currentExtent.Width / currentExtent.Height;
            var selectedRatio = selectedExtent.Width / selectedExtent.Height;

            Envelope newExtent;
            if (selectedRatio > currentRatio)
            {
                var ratio = currentExtent.Width / selectedExtent.Width;
                var newWidth = currentExtent.Width * ratio;
                newExtent = new Envelope(new MapPoint(center.X - newWidth / 2, center.Y), new MapPoint(center.X + newWidth / 2, center.Y));
            }
            else
            {
                var ratio = currentExtent.Height / selectedExtent.Height;
                var newHeight = currentExtent.Height * ratio;
                newExtent = new Envelope(new MapPoint(center.X, center.Y - newHeight / 2), new MapPoint(center.X, center.Y + newHeight / 2));
            }
            return newExtent;
        }

        private void SetMapExtent(Envelope envelope)
        {
            // All programmatic zooms in this class go through IEsriMap.ZoomTo.
            _map.ZoomTo(envelope);
        }

        #region Basemap Creation Complete

        /// <summary>
        /// ResetMapMode runs synchronously through the application dispatcher, so it executes on
        /// the UI thread; when Application.Current is null, nothing is done.
        /// </summary>
        private void OnBasemapCreationComplete(object sender, EventArgs e)
        {
            if (Application.Current != null)
            {
                Application.Current.Dispatcher.Invoke(new Action(ResetMapMode));
            }
        }
        #endregion

        #region SHOW ATTRIBUTES
        private void ShowAttributes(SpatialFeature feature, FeatureLabel label)
        {
            // Passes EditingEnabled so the attributes editor opens in the current editing state.
            ShowLightbox(Lightboxes.AttributesEditor, AttributesEditorViewModel.CreateLightboxBundle(feature, label, LayerManager, EditingEnabled));
        }
        #endregion

        #region Part Browser Selection
        private void OnPartBrowserSelectionCancelled(object sender, EventArgs e)
        {
            // Cancelling the browser leaves Add through ResetMapMode, which goes to Select.
            ResetMapMode();
        }

        /// <summary>
        /// Makes sure a layer exists for the chosen type, creating the feature layer and its
        /// attached-geometry layers when it is missing. It then locks adding to that layer,
        /// restricts the editor to it and starts an add using the catalog symbol settings, else the
        /// project settings, else random settings for the geometry type.
        /// </summary>
        private void OnPartBrowserPartSelected(object sender, SelectedPartEventArgs e)
        {
            string selectedLayerId = LayerHelper.GetLayerId(new LayerKey(e.SelectedFeatureType.Name, e.SelectedFeatureType.CatalogId));
            ///
            /// IMPROVEMENT - [FEATURE][ENHANCEMENT]
            ///
            /// Move this to a shared method in the LayerFactory or another centrally accessible singleton
            /// Description - Currently we use the same code to create new graphic layers in this , the basemap loading code
            /// , the export database methods, and the project explorer loading. Additionally magic strings are used to define
            /// some of the layers attributes. We should be able to create a single class that defines our naming conventions etc.
            /// Example:
            ///             CreateGraphicLayer(projectName, layerName,
            ///             match to a class & symbology xml element)
            if (LayerManager.HasLayer(selectedLayerId) == false)
            {
                var pointLayer = LayerFactory.GetFeaturesLayer(
                    new LayerKey(
                        e.SelectedFeatureType.Name,
                        e.SelectedFeatureType.CatalogId),
                    e.SelectedFeatureType.GeometryType,
                    false,
                    ProjectStorage);

                LayerManager.AddMultiLayer(pointLayer);

                var spatialPointLayer = pointLayer.FeaturesLayer as SpatialFeatureLayer;
                if (spatialPointLayer != null)
                {
                    foreach (var agLayer in spatialPointLayer.AttachedGeometryLayers)
                    {
                        var multiLayer = new MultiLayer(agLayer);
                        LayerManager.AddMultiLayer(multiLayer);
                    }
                }
            }

            // The add lock is applied whether or not the layer was just created.
            LayerManager.EnableAddLock(selectedLayerId);

            IList<string> layerIds = new List<string> { selectedLayerId };

            Editor.LayerIDs = layerIds;

            SymbolSettings symbolSettings = LayerFactory.GetSymbolSettingsForCatalog(new LayerKey(e.SelectedFeatureType.Name, e.SelectedFeatureType.CatalogId), CatalogManager) ??
                                            LayerFactory.GetSymbolSettingsForProject(new LayerKey(e.SelectedFeatureType.Name, e.SelectedFeatureType.CatalogId)) ??
                                            LayerFactory.GetRandomSymbolSettings(e.SelectedFeatureType.GeometryType);
            Symbol symbol = LayerFactory.GetSymbolFromSymbolSettings(symbolSettings, e.SelectedFeatureType.GeometryType);

            // The add starts only if the editor accepts the symbol; nothing is logged when it does
            // not.
            if (Editor.Add.CanExecute(symbol))
            {
                Editor.Add.Execute(symbol);
            }

            // Point types get a cursor built from their legend icon; other geometry types use the
            // arrow.
            if (e.SelectedFeatureType.GeometryType == ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point)
            {
                Map.Cursor = CursorCreator.CreateCursor(LegendIconMaker.GetBitmapIcon(symbolSettings, symbolSettings.SymbolSize, e.SelectedFeatureType.GeometryType), 8, 8);
            }
            else
            {
                Map.Cursor = Cursors.Arrow;
            }
        }
        #endregion

        #region Graphic Click Events
        /// <summary>
        /// Forward the left mouse down event to the OnMapMouseDown method to deselect the graphic being edited and allow part browser to be shown
        /// </summary>
        private void OnGraphicLeftMouseDown(object sender, GraphicMouseButtonEventArgs e)
        {
            // Passes null event args, which OnMapMouseDown does not read.
            OnMapMouseDown(sender, null);
        }

        /// <summary>
        /// The context menu is created on the clicked element the first time only, and the closing
        /// handler is attached with it, so each element gets one menu and one subscription. Before
        /// the menu view model is reset with the graphic, any edit is cancelled, the editor
        /// selection is cleared and the zoom draw tool is disabled. An element whose menu has no
        /// ObjectContextMenuViewModel is left untouched.
        /// </summary>
        private void OnGraphicRightClick(object sender, GraphicMouseButtonEventArgs e)
        {
            var frameworkElement = e.OriginalSource as FrameworkElement;
            if (frameworkElement != null)
            {
                if (frameworkElement.ContextMenu == null)
                {
                    frameworkElement.ContextMenu = new ObjectContextMenu();
                    frameworkElement.ContextMenuClosing += OnContextMenuClose;
                }

                ObjectContextMenuViewModel viewModel = frameworkElement.ContextMenu.DataContext as ObjectContextMenuViewModel;
                if (viewModel != null)
                {
                    CancelCurrentEdit();
                    ClearEditorSelection();
                    DisableDraw();
                    viewModel.Reset(this, e.Graphic);
                    frameworkElement.Visibility = Visibility.Visible;
                    frameworkElement.BringIntoView();
                }
            }
        }

        /// <summary>
        /// Once the menu is no longer visible, the menu view model is reset with a null graphic,
        /// clearing the graphic it was given.
        /// </summary>
        private void OnContextMenuClose(object sender, ContextMenuEventArgs e)
        {
            FrameworkElement frameworkElement = sender as FrameworkElement;
            if (frameworkElement != null)
            {
                if (frameworkElement.ContextMenu.Visibility != Visibility.Visible)
                {
                    ObjectContextMenuViewModel contextItemsViewModel = frameworkElement.ContextMenu.DataContext as ObjectContextMenuViewModel;
                    if (contextItemsViewModel != null)
                    {
                        contextItemsViewModel.Reset(this, null);
                    }
                }
            }
        }
        #endregion

        #region SelectedPartChanged
        private void OnSelectedPartChanged(Graphic part)
        {
            // Goes through the SelectedGraphic setter so the context buttons and the label colour
            // refresh.
            SelectedGraphic = part;
        }
        #endregion

        #region Editing Layers Changed
        private void OnEditEnabledLayersCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Re-running vertex editing lets the editor work on the changed layer set without
            // leaving Edit mode.
            if (MapMode == SELVEREN.Aspect.Desktop.ViewModels.MapMode.Edit && Editor.EditVertices.CanExecute(null))
            {
                Editor.EditVertices.Execute(null);
            }
        }
        #endregion

        /// <summary>
        /// Called when the map receives a mouse down event. Reset the map mode to original mode to set the editing state
        /// </summary>
        /// <param name="sender">Origin (The map)</param>
        /// <param name="e">ignored</param>
        private void OnMapMouseDown(object sender, MouseButtonEventArgs e)
        {
            // Unforced and with the current mode, SetMapMode returns early; in Select mode it
            // first restarts a new editor selection, otherwise a mouse-down changes nothing.
            SetMapMode(MapMode);
        }

        /// <summary>
        /// Pan and the zoom modes are always allowed. Select needs an editable layer and an editor
        /// able to start a new selection, but not editing. Add needs editing, and Edit needs
        /// editing plus an editable layer. AddArea and AddCoverage need editing and a selection
        /// that qualifies for that kind of addition. Any other value throws.
        /// </summary>
        private bool CanSetMapMode(MapMode mode)
        {
            switch (mode)
            {
                case MapMode.Select:
                    if (LayerManager.HasEditableLayer == false)
                    {
                        return false;
                    }

                    if (Editor.Select.CanExecute("New") == false)
                    {
                        return false;
                    }

                    break;

                case MapMode.Pan:
                case MapMode.ZoomIn:
                case MapMode.ZoomOut:
                    break;

                case MapMode.Add:
                    if (EditingEnabled == false)
                    {
                        return false;
                    }

                    break;

                case MapMode.Edit:
                    if (EditingEnabled == false)
                    {
                        return false;
                    }

                    if (LayerManager.HasEditableLayer == false)
                    {
                        return false;
                    }

                    break;

                case MapMode.AddArea:
                    if (EditingEnabled == false)
                    {
                        return false;
                    }

                    if (CanGraphicHaveAdditionalArea(SelectedGraphic) == false)
                    {
                        return false;
                    }

                    break;

                case MapMode.AddCoverage:
                    if (EditingEnabled == false)
                    {
                        return false;
                    }

                    if (CheckIfSelectedPartCanHaveValveCoverage(SelectedGraphic) == false)
                    {
                        return false;
                    }

                    break;

                default:
                    throw new ArgumentOutOfRangeException("mode");
            }


            return true;
        }

        #region Map Control Methods

        /// <summary>
        /// Sets the map mode.
        /// </summary>
        /// <param name="mapMode">The map mode.</param>
        private void SetMapMode(MapMode mapMode, bool forceSet = false)
        {
            // An unforced request for the mode already in effect changes nothing, except that
            // Select restarts a new editor selection.
            if (!forceSet && MapMode == mapMode)
            {
                if (MapMode == MapMode.Select)
                {
                    if (LayerManager != null && LayerManager.HasEditableLayer && Editor.Select.CanExecute("New"))
                    {
                        Editor.Select.Execute("New");
                    }
                }
                return;
            }

            ErrorLogger.Debug("Updating map mode to " + mapMode);

            // Disable part browser on mode change
            if (forceSet || MapMode == SELVEREN.Aspect.Desktop.ViewModels.MapMode.Add)
            {
                // A forced change, or any change away from Add, cancels the edit, clears the
                // selection, releases the add lock and resets the part browser, unless the target
                // is AddArea or AddCoverage, which build on the currently selected graphic.
                if (mapMode != SELVEREN.Aspect.Desktop.ViewModels.MapMode.AddArea && mapMode != SELVEREN.Aspect.Desktop.ViewModels.MapMode.AddCoverage)
                {
                    // Canceling edit here should be OK because we are not in an add area nor add valve coverage edit session.
                    CancelCurrentEdit();
                    ClearEditorSelection();
                    LayerManager.DisableAddLock();
                    PartBrowser.Reset();
                }
            }

            // Each branch prepares the editor and the draw tool for the target mode; Select and
            // Edit return before MapMode is assigned when the editor refuses, so the old mode
            // stays in place.
            switch (mapMode)
            {
                case MapMode.Select:
                    {
                        // The editor selection is cleared before a new one starts; with no
                        // editable layer this logs a warning and leaves the mode unchanged.
                        DisableDraw();
                        CancelCurrentEdit();
                        ClearEditorSelection();

                        if ((LayerManager != null) && LayerManager.HasEditableLayer && Editor.Select.CanExecute("New"))
                        {
                            Editor.Select.Execute("New");
                        }
                        else
                        {
                            ErrorLogger.Warn("Attempted to set map mode to SELECT but failed");
                            return;
                        }
                        break;
                    }
                case MapMode.Pan:
                    {
                        CancelCurrentEdit();
                        ClearEditorSelection();
                        DisableDraw();
                        break;
                    }
                // Only the zoom modes enable the rectangle draw tool whose completion drives
                // OnClientDrawCompleted.
                case MapMode.ZoomIn:
                case MapMode.ZoomOut:
                    {
                        ClearEditorSelection();
                        CancelCurrentEdit();
                        EnableDraw();
                        break;
                    }
                case MapMode.Add:
                    {
                        // You are always in this map mode when in edit mode
                        DisableDraw();
                        CancelCurrentEdit();

                        // Show the part browser ( only if adding a new feature and not working on additional parts on geometry )
                        PartBrowser.Reset();
                        PartBrowser.BrowserVisible = true;
                        break;
                    }
                case MapMode.Edit:
                    {
                        ClearEditorSelection();
                        DisableDraw();

                        // You are always in this map mode when in edit mode
                        if (Editor.EditVertices.CanExecute(null))
                        {
                            Editor.EditVertices.Execute(null);
                        }
                        else
                        {
                            //Abort set map mode if editor edit vertices cannot be set
                            ErrorLogger.Warn("Attempted to set map mode to EDIT but failed");
                            return;
                        }

                        break;
                    }
                case MapMode.AddArea:
                    {
                        DisableDraw();
                        CancelCurrentEdit();

                        ChangeToAddAreaMode();

                        break;
                    }
                case MapMode.AddCoverage:
                    {
                        DisableDraw();
                        CancelCurrentEdit();

                        ChangeToAddCoverageMode();

                        break;
                    }
                default:
                    {
                        throw new ArgumentOutOfRangeException("mapMode");
                    }
            }

            // The property setter records the previous mode; the cursor returns to the arrow,
            // replacing any part-icon cursor.
            MapMode = mapMode;
            Map.Cursor = Cursors.Arrow;
        }

        /// <summary>
        /// Needs a selected feature graphic and an open storage; otherwise it returns without
        /// entering the mode. Adding is locked to the feature's Coverage layer and to its own
        /// layer, the editor may add only to the Coverage layer, and a polygon add starts with
        /// random symbol settings. The completion handler is attached and InValveCoverageMode set
        /// only when Editor.Add returns without throwing; an exception shows a message instead.
        /// </summary>
        private void ChangeToAddCoverageMode()
        {
            SpatialFeatureGraphic partGraphic = SelectedGraphic as SpatialFeatureGraphic;
            if (partGraphic == null)
            {
                ErrorLogger.Error("Failed to change mapMode to ADD COVERAGE because the selected graphic was not a PartGraphic");
                return;
            }
            if (_projectStorageContainer.IsOpen ==false)
            {
                return;
            }
                  

            SpatialFeatureGraphic graphic = (SpatialFeatureGraphic)SelectedGraphic;
            string coverageLayerId = LayerHelper.GetLayerId(graphic.SpatialFeature.FeatureType.LayerKey, "Coverage");
            string descriptorLayerId = LayerHelper.GetLayerId(graphic.SpatialFeature.FeatureType.LayerKey);
            LayerManager.EnableAddLock(coverageLayerId, descriptorLayerId);
            IList<string> layerIds = new List<string> { coverageLayerId };
            Editor.LayerIDs = layerIds;

            SymbolSettings symbolSettings = LayerFactory.GetRandomSymbolSettings(ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polygon);
            Symbol symbol = LayerFactory.GetSymbolFromSymbolSettings(symbolSettings, ESRI.ArcGIS.Mobile.Geometries.GeometryType.Polygon);

            try
            {
                // Executed without a CanExecute check; the surrounding try turns a failure into
                // the message.
                Editor.Add.Execute(symbol);
                EditTracker.EditComplete += OnValveCoverageEditCompleted;
                InValveCoverageMode = true;
            }
            catch (Exception e)
            {
                ErrorLogger.Error(e.Message, e);
                MessageBox.Show("Unable to add attached geometry.");
            }
        }

        /// <summary>
        /// Unsubscribes first, so it handles one completion only, and clears InValveCoverageMode
        /// before ResetMapMode; that call may cancel the current edit again, and with the flag
        /// already false the cancel goes to the editor instead of back into this method. Editing
        /// returns to the layer manager's edit-enabled layers.
        /// </summary>
        private void OnValveCoverageEditCompleted()
        {
            EditTracker.EditComplete -= OnValveCoverageEditCompleted;
            InValveCoverageMode = false;
            LayerManager.DisableAddLock();
            Editor.LayerIDs = LayerManager.EditEnabledLayers;
            if (LayerManager.SelectedGraphics != null)
            {
                LayerManager.SelectedGraphics.Clear();
            }
            ClearEditorSelection();
            ResetMapMode();
        }

        /// <summary>
        /// Adds further area to the selected feature or attached geometry on that graphic's own
        /// layer, drawing with the graphic's current symbol. InAddAreaMode is set before the add
        /// starts and is cleared by OnAddAreaEditCompleted.
        /// </summary>
        private void ChangeToAddAreaMode()
        {
            string layerId;
            SpatialFeatureGraphic partGraphic;
            AttachedGeometryGraphic attachedItemGraphic;
            if (SelectedGraphic is SpatialFeatureGraphic)
            {
                partGraphic = SelectedGraphic as SpatialFeatureGraphic;
                layerId = partGraphic.LayerId;
            }
            else if (SelectedGraphic is AttachedGeometryGraphic)
            {
                attachedItemGraphic = SelectedGraphic as AttachedGeometryGraphic;
                layerId = attachedItemGraphic.LayerId;
            }
            else
            {
                ErrorLogger.Error("Failed to change to ADD AREA mode");
                return;
            }

            InAddAreaMode = true;

            LayerManager.EnableAddLock(layerId);
            IList<string> layerIds = new List<string> { layerId };

            Editor.LayerIDs = layerIds;

             Symbol symbol = SelectedGraphic.Symbol;

            if (Editor.Add.CanExecute(symbol))
            {
                Editor.Add.Execute(symbol);
            }
            else
            {
                ErrorLogger.Warn("Failed to execute editor add on layer " + layerId);
            }

            EditTracker.EditComplete += OnAddAreaEditCompleted;
        }

        private void EnableDraw()
        {
            // Logs only when the draw tool was already enabled.
            if (_clientDraw.IsEnabled == false)
            {
                _clientDraw.IsEnabled = true;
            }
            else
            {
                ErrorLogger.Debug("Unable to enable draw");
            }
        }

        /// <summary>
        /// Clears the editors selection.
        /// </summary>
        private void ClearEditorSelection()
        {
            // Removes the editor's selection outline; when the editor cannot clear, only a debug
            // line is written.
            if (Editor.ClearSelection.CanExecute(null))
            {
                Editor.ClearSelection.Execute(null);
            }
            else
            {
                ErrorLogger.Debug("Unable to clear editor selection");
            }
        }

        /// <summary>
        /// An active coverage or area session is ended through its completion handler, which also
        /// resets the map mode; only outside those sessions is the editor's active operation
        /// cancelled. The cursor goes back to the arrow first in all cases.
        /// </summary>
        private void CancelCurrentEdit()
        {
            Map.Cursor = Cursors.Arrow;
            if (InValveCoverageMode)
            {
                OnValveCoverageEditCompleted();
            }
            else if (InAddAreaMode)
            {
                OnAddAreaEditCompleted();
            }
            else
            {
                if (Editor.CancelActive.CanExecute(null))
                {
                    Editor.CancelActive.Execute(null);
                }
                else
                {
                    //Keeping this code for troubleshooting purposes
                    string layers = Editor.LayerIDs.Aggregate(string.Empty, (current, layer) => current + " " + layer);

                    ErrorLogger.Debug("Unable to cancel active edit." +
                        Environment.NewLine + "\tEditing Layers " + layers);
                }
            }
        }
        #endregion

        /// <summary>
        /// Mirrors the coverage completion: it unsubscribes, clears the flag and the add lock,
        /// empties both selections, restarts selection on the editor and resets the map mode.
        /// Editor.LayerIDs is left as the single layer that ChangeToAddAreaMode set.
        /// </summary>
        private void OnAddAreaEditCompleted()
        {
            EditTracker.EditComplete -= OnAddAreaEditCompleted;
            InAddAreaMode = false;
            LayerManager.DisableAddLock();

            if (LayerManager.SelectedGraphics != null)
            {
                LayerManager.SelectedGraphics.Clear();
            }
            //// To remove yellow rectangle around selected part
            ClearEditorSelection();

            if (Editor.Select.CanExecute(null))
            {
                Editor.Select.Execute(null);
            }

            ResetMapMode();
        }

        private void DisableDraw()
        {
            // Disabling only when enabled keeps repeated mode changes from toggling the tool.
            if (_clientDraw.IsEnabled)
            {
                _clientDraw.IsEnabled = false;
            }
        }

        #region OnMapLayersInitialized
        private void OnMapLayersInitialized(object sender, EventArgs args)
        {
            // Runs once the layer collection reports that it is initialized, so the limit is
            // applied to the loaded map.
            Map.MinimumResolution = MIN_RESOLUTION;
        }
        #endregion

        #region OnLocationSelected
        private void OnLocationSelected(object sender, LocationSelectedEventArgs e)
        {
            // A location without a viewport is ignored.
            if (e.ViewPort != null)
            {
                _map.ZoomTo(e.ViewPort);
            }
        }
        #endregion

        #region OnLightboxContentChanged
        private void OnLightboxContentChanged(object sender, LightboxContentChangedArgs e)
        {
            // Every command whose CanExecute reads IsRibbonEnabled is disabled while a lightbox is
            // shown.
            IsRibbonEnabled = !e.IsVisible;
        }
        #endregion
        #region LoadExportOptions
        /// <summary>
        /// Sets ShowExportButton to true for a valid ProPlus licence, any Enterprise licence or any
        /// Free licence; any other case leaves it at its initial value of true.
        /// </summary>
        private void LoadExportOptions()
        {
            var licenseProvision = _licenseProvider.GetStoredLicenseProvision(false);

            if ((licenseProvision.LicenseState == LicenseState.Valid && licenseProvision.License.ProductLevel == AspectProductLevel.ProPlus) ||
            licenseProvision.License.ProductLevel == AspectProductLevel.Enterprise)
            {
                ShowExportButton = true;
            }
            if (licenseProvision.License.ProductLevel == AspectProductLevel.Free)
            {
                ShowExportButton = true;
            }
        }
        #endregion

        #region IsPartTypeVisible
        /// <summary>
        /// Same rule as the instance overload, but against any ILayerManager, for callers that have
        /// no instance of this view model.
        /// </summary>
        public static bool IsPartTypeVisible(LayerKey layerKey, ILayerManager layerManager)
        {
            MultiLayer layer = layerManager.GetLayer(layerKey);
            return (layer != null && layer.FeaturesVisible);
        }
        #endregion

        #region OnLightboxHide
        /// <summary>
        /// The scale bar returns to white whenever any lightbox hides, and the base handler runs
        /// before the result is read. A successful report result is forwarded through
        /// GenerateReport, and closing the label-colour lightbox clears the selection, which also
        /// hides the context buttons.
        /// </summary>
        protected override void OnLightboxHide(Lightbox lightboxHidden, LightboxHideEventArgs e)
        {
            ScalebarColor = Brushes.White;
            base.OnLightboxHide(lightboxHidden, e);

            switch (lightboxHidden.Type)
            {
                case Lightboxes.GenerateReport:
                    {
                        bool success;
                        ReportInfo reportInfo;
                        GenerateReportViewModel.TryGetLightboxResult(e.Bundle, out success, out reportInfo);
                        var handler = GenerateReport;
                        if (success && handler != null)
                        {
                            handler(this, new GenerateReportEventArgs(reportInfo));
                        }
                        break;
                    }
                case Lightboxes.LabelColor:
                    {
                        SelectedGraphic = null;
                        break;
                    }
            }
        }
        #endregion

        public ICommand InitializeMapCommand
        {
            get
            {
                // Always executable; each execution runs InitializeMap.
                return _initializeMapCommand ?? (_initializeMapCommand = new RelayCommand(InitializeMap, () => { return true; }));
            }
        }

        /// <summary>
        /// Text for the pointer position, rewritten on each mouse move over a map that has an
        /// extent.
        /// </summary>
        public string MouseMapCoordinates
        {
            get
            {
                return _mouseMapCoordinates;
            }

            set
            {
                _mouseMapCoordinates = value;
                RaisePropertyChanged(() => MouseMapCoordinates);
            }
        }

        /// <summary>
        /// Gets the String const for csv file exports.
        /// </summary>
        /// <returns>Returns a string constant</returns>
        public string CsvExport
        {
            // ExportProject compares its parameter against these same constants, so binding one of
            // these values as the command parameter selects that export.
            get { return CSV_FILE; }
        }

        /// <summary>
        /// Gets the String const for image exports.
        /// </summary>
        /// <returns>Returns a string constnat</returns>
        public string ImageExport
        {
            get { return IMAGE_EXPORT; }
        }

        /// <summary>
        /// Gets the String const for shapefile exports.
        /// </summary>
        /// <returns>Returns a string constnat</returns>
        public string ShapeExport
        {
            get { return SHAPE_FILE; }
        }

        /// <summary>
        /// Gets the String const for gdb exports.
        /// </summary>
        /// <returns>Returns a string constnat</returns>
        public string GdbExport
        {
            get { return GDB_FILE; }
        }

        /// <summary>
        /// Gets the String const for kml exports.
        /// </summary>
        /// <returns>Returns a string constnat</returns>
        public string KmlExport
        {
            get { return KML_FILE; }
        }

        public bool Initialized
        {
            // Reports whether Initialize has run, so callers can check before touching
            // LayerManager or EditTracker.
            get { return _isInitialized; }
        }

        public BaseMapViewModel BaseMap
        {
            get { return _baseMap; }
        }

        /// <summary>
        /// Gets the map.
        /// </summary>
        public IEsriMap Map
        {
            get { return _map; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether or not the ribbon is enabled.
        /// </summary>
        public bool IsRibbonEnabled
        {
            get { return _isRibbonEnabled; }
            set
            {
                _isRibbonEnabled = value;
                RaisePropertyChanged(_isRibbonEnabledPropertyName ?? (_isRibbonEnabledPropertyName = HelperMethods.GetPropertyName(() => IsRibbonEnabled)));
            }
        }

        public SearchAddressViewModel AddressLookupViewModel
        {
            get { return _addressLookupViewModel; }
        }

        /// <summary>
        /// Gets the editor.
        /// </summary>
        public IEsriEditor Editor
        {
            get { return _editor; }
        }

        /// <summary>
        /// Gets the edit tracker.
        /// </summary>
        public EditsTracker EditTracker
        {
            // Throws until Initialize has run, so any command delegate that reaches it must run
            // only after initialization.
            get
            {
                ThrowIfNotInitialized();
                return _editTracker;
            }
        }

        /// <summary>
        /// Recomputed on every SelectedGraphic change; unlike the label-colour button, it does not
        /// depend on EditingEnabled.
        /// </summary>
        public bool IsValveCoverageButtonVisible
        {
            get { return _isValveCoverageButtonVisible; }
            set
            {
                _isValveCoverageButtonVisible = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => IsValveCoverageButtonVisible));
            }
        }

        public bool IsSymbologyButtonVisible
        {
            get { return _isSymbologyButtonVisible; }
            set
            {
                _isSymbologyButtonVisible = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => IsSymbologyButtonVisible));
            }
        }

        public bool IsLabelColorButtonVisible
        {
            get { return _isLabelColorButtonVisible; }
            set
            {
                _isLabelColorButtonVisible = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => IsLabelColorButtonVisible));
            }
        }

        /// <summary>
        /// Starts true, and LoadExportOptions only ever sets it to true.
        /// </summary>
        private bool _showExportButton = true;
        public bool ShowExportButton
        {
            get { return _showExportButton; }
            set
            {
                _showExportButton = value;
                RaisePropertyChanged(HelperMethods.GetPropertyName(() => ShowExportButton));
            }
        }

        public CatalogManager CatalogManager
        {
            get { return _catalogManager; }
        }

        /// <summary>
        /// Gets the ProjectStorage instance of the current project.
        /// </summary>
        public IProjectStorage ProjectStorage
        {
            // Fixed at construction from the container's Storage; the methods in this class that
            // need the current project at call time ask the kernel's ProjectManager instead.
            get { return _projectStorage; }
        }
    }
}
