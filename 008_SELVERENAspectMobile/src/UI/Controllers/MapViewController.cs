/*
 * Runs the map screen of the mobile app. It ties an IMapView, the ArcGIS map, the current
 * project's storage and a cache of recently used catalog parts to GPS input. Assigning View does
 * the one-time setup: it closes any open GPS connection, disables edit and navigation, fills the
 * part selector and builds the layer manager. Methods that use _layerManager therefore need View
 * set first. Parts picked in the browser or the selector are stored by ActivatePart and used by
 * AddNewPart. A map tap sets a context feature that the Edit, Delete and Navigate menu items and
 * OnGpsChanged act on.
 */
namespace SELVEREN.Aspect.Mobile.UI.Controllers
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;

    using ESRI.ArcGIS.Mobile.Geometries;
    using ESRI.ArcGIS.Mobile.Gps;
    using ESRI.ArcGIS.Mobile.WinForms;

    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features;
    using SELVEREN.Aspect.Features.Attributes;
    using SELVEREN.Aspect.Features.Catalog;
    using SELVEREN.Aspect.Mobile.ArcGIS;
    using SELVEREN.Aspect.Mobile.UI.Views;
    using SELVEREN.Aspect.Mobile.ViewModels;
    using SELVEREN.Aspect.Mobile.Views;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Aspect.Symbology;
    using SELVEREN.Common.Data;
    using SELVEREN.Common.Licensing;
    using SELVEREN.MvvmLight.CF.Extra;

    using MVCSharpCF.Core;

    using Ninject;

    using Point = ESRI.ArcGIS.Mobile.Geometries.Point;

    /// <summary>
    /// Owners must call Dispose so the GPS handler is removed and the menus and layer manager are
    /// released.
    /// </summary>
    public class MapViewController : ControllerBase<IMapView>, IDisposable
    {
        #region Fields
        /// <summary>
        /// Read only in the View setter, where the stored provision is passed to the layer manager.
        /// </summary>
        private readonly LicenseProvider<AspectLicense> _licenseProvider;

        private readonly Map _map;

        /// <summary>
        /// Captured once in the constructor. Several handlers instead resolve ProjectManager again
        /// and read CurrentProject at the time of the call.
        /// </summary>
        private readonly IDataContainer<ProjectStorage> _project;

        /// <summary>
        /// The selector view sends indexes back into this cache's FeatureTypes and GetParts lists,
        /// so SelectPart relies on the cache's ordering.
        /// </summary>
        private readonly CatalogFeatureUsageCache _partUsageCache = new CatalogFeatureUsageCache(3, 3);

        /// <summary>
        /// Set together with _activePartCategoryValues and _activePartType by ActivatePart, and
        /// read together by AddNewPart.
        /// </summary>
        private IList<InFieldAttribute> _activePartAdditionalInfoFields;

        private IList<CatalogAttributeValue> _activePartCategoryValues;

        private CatalogFeatureType _activePartType;

        /// <summary>
        /// Context layer and feature are set by LoadContextPart and cleared by a new tap, Edit,
        /// Delete or StopCollectingPoints.
        /// </summary>
        private FeatureLayer _contextLayer;

        private SpatialFeature _contextFeature;

        /// <summary>
        /// Null until StartCollectingPoints runs, which is why StopCollectingPoints checks it
        /// before unhooking.
        /// </summary>
        private SerialPortGpsConnection _gpsConnection;

        /// <summary>
        /// Fixed Edit/Delete/Navigate menu, built once in the constructor and reused for every
        /// selected part.
        /// </summary>
        private ContextMenu _partContextMenu;

        /// <summary>
        /// Created on the first ambiguous tap, then cleared and refilled on each later one.
        /// </summary>
        private ContextMenu _selectablePartsContextMenu;

        /// <summary>
        /// Kept so the selection menu, and the part menu opened later from one of its items, both
        /// appear where the user tapped.
        /// </summary>
        private System.Drawing.Point _lastSelectTapPoint;

        /// <summary>
        /// Null before View is assigned and after Dispose.
        /// </summary>
        private MapLayerManager _layerManager;

        private readonly ProjectManager _projectManager;

        /// <summary>
        /// Cached from the view so SelectPartOnMap can choose its pixel search radius.
        /// </summary>
        private Resolution _viewResolution;
        #endregion Fields

        #region Constructors
        /// <summary>
        /// Both arguments are required. The part context menu is built here so it exists before the
        /// first tap.
        /// </summary>
        public MapViewController(Map map, LicenseProvider<AspectLicense> licenseProvider)
        {
            if (map == null)
            {
                throw new ArgumentNullException("map");
            }

            if (licenseProvider == null)
            {
                throw new ArgumentNullException("licenseProvider");
            }

            this._map = map;
            this._licenseProvider = licenseProvider;
            this._projectManager = Runner.NinjectKernel.Get<ProjectManager>();
            this._project = this._projectManager.CurrentProject;
            this.BuildContextMenu();
        }
        #endregion Constructors

        #region Properties
        /// <summary>
        /// The setter holds all map-screen initialisation; assigning a view again repeats it and
        /// builds a new layer manager.
        /// </summary>
        public override IMapView View
        {
            get
            {
                return base.View;
            }

            set
            {
                base.View = value;
                // Back-reference so the view can route user actions to this controller.
                base.View.Controller = this;
                // Read after base.View is set, because the View getter returns base.View.
                this._viewResolution = this.View.Resolution;

                // setup the gps connection
                var gps = Runner.NinjectKernel.Get<SerialPortGpsConnection>();
                // The kernel's GPS connection is closed, so the screen starts with GPS off, which
                // matches navigation being disabled below.
                if (gps.IsOpen)
                {
                    gps.Close();
                }

                this.View.SetGpsConnection(gps);

                // set midposting state
                this.View.UpdateEditEnabledState(false);

                // set navigating enabled state
                this.View.UpdateNavigateEnabledState(false);

                // push the parts we have available into the parts selector
                this.UpdatePartSelector();

                // get a copy of the stored license provision
                var currentProvision = this._licenseProvider.GetStoredLicenseProvision(false);

                // Needs _viewResolution and the provision read above, so it must stay after them
                // in the setter.
                this._layerManager = new MapLayerManager(this._project.Storage, this._map, this._viewResolution, currentProvision);
                this._layerManager.ZoomToProjectExtent();
            }
        }
        #endregion Properties

        #region Public Methods
        /// <summary>
        /// Uses the part type and attribute lists from the last ActivatePart. Tags are ordered as
        /// category tags, then additional-info tags, then a user-entered multi-line Comments
        /// attribute. A null result from GetDataTags just adds nothing. The finally block restores
        /// the cursor even if the scrubber throws.
        /// </summary>
        public void AddNewPart()
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                var projectManager = Runner.NinjectKernel.Get<ProjectManager>();

                var catalogManager = Runner.NinjectKernel.Get<CatalogManager>();
                // The scrubber works on storage fetched from the kernel's ProjectManager at call
                // time, not on the cached _project.
                var scrubber = new CatalogScrubber(projectManager.CurrentProject.Storage, catalogManager);

                // grab a new project part
                var part = scrubber.GetProjectPart(this._activePartType);

                var tags = new List<FeatureAttribute>();

                // category tags
                var categoryTags = scrubber.GetDataTags(this._activePartCategoryValues);
                if (categoryTags != null)
                {
                    tags.AddRange(categoryTags);
                }

                // additional info tags
                var additionalInfoTags = scrubber.GetDataTags(this._activePartAdditionalInfoFields);
                if (additionalInfoTags != null)
                {
                    tags.AddRange(additionalInfoTags);
                }

                // coments tag for bonus data
                var comments = new StringAttribute("Comments")
                                   {
                                       AttributeType =
                                           AttributeType
                                               .UserEntered,
                                       IsMultiLine
                                           =
                                           true
                                   };
                // Added last so Comments follows the catalog-derived tags in the workflow.
                tags.Add(comments);

                this.ShowPartDetailsWorkflow(part, tags);
            }
            finally
            {
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Always true: adding a part is never blocked here.
        /// </summary>
        public bool CanAddPart()
        {
            return true;
        }

        /// <summary>
        /// Standard dispose pattern; the finalizer is suppressed because all cleanup happens in
        /// Dispose(bool).
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The dialog is owned by the map form. The cursor is reset before ShowDialog so no wait
        /// cursor shows while the dialog is open. The finally block also covers a failure before
        /// that point.
        /// </summary>
        public void OpenCollectionSettings()
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                using (var collectionSettingsForm = new CollectionSettingsForm { Owner = (Form)this.View })
                {
                    collectionSettingsForm.ViewModel = ViewModels.ViewModelLocator.CollectionSettings;

                    Cursor.Current = Cursors.Default;

                    collectionSettingsForm.ShowDialog();
                }
            }
            finally
            {
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// partTypeIndex indexes the cache's FeatureTypes and partIndex indexes that type's parts;
        /// for example, (1, 0) picks the first cached part of the second type. Out-of-range indexes
        /// throw from the list indexers. The cache itself is not updated here.
        /// </summary>
        public void SelectPart(int partTypeIndex, int partIndex)
        {
            CatalogFeatureType partType = this._partUsageCache.FeatureTypes[partTypeIndex];
            CatalogFeature part = this._partUsageCache.GetParts(partType)[partIndex];

            var categoryValues = this._partUsageCache.GetCategoryValues(part);
            var additionalInfoFields = this._partUsageCache.GetAdditionalInfoFields(part);

            this.ActivatePart(partType, categoryValues, additionalInfoFields);
        }

        /// <summary>
        /// The search radius is 100 pixels on VGA and 50 otherwise, converted to map units. Each
        /// visible layer adds its (key, layer) candidates near the tap. No candidates leaves the
        /// context cleared and shows nothing. One candidate opens the part menu at once. Several
        /// candidates go to the selection menu, after the tap point is saved for later placement.
        /// </summary>
        public void SelectPartOnMap(System.Drawing.Point tapPoint, Map map)
        {
            // convert pixel value to corresponding map value
            int searchRadius;
            if (this._viewResolution == Resolution.VGA)
            {
                searchRadius = 100;
            }
            else
            {
                searchRadius = 50;
            }

            // Converts the pixel radius to a map distance at the current map scale, so the same
            // finger-sized area is searched at any zoom.
            double searchRadiusMap = map.ToMap(searchRadius);

            // convert tap point to map point
            var tapCoordinate = map.ToMap(tapPoint);
            // Cleared before searching, so a tap away from any part leaves no context feature, and
            // OnGpsChanged then ignores GPS updates.
            this._contextLayer = null;
            this._contextFeature = null;

            var selectableParts = new List<KeyValuePair<Key, FeatureLayer>>();

            var visibleLayers = this._layerManager.Layers.Where(layer => layer.Visible);
            foreach (var layer in visibleLayers)
            {
                var ag = layer as AttachedGeometryLayer;
                if (ag != null)
                {
                    selectableParts.AddRange(ag.GetPartsNearTap(new Point(tapCoordinate), searchRadiusMap));
                }

                var fl = layer as FeatureLayer;
                if (fl != null)
                {
                    // Clears each visible feature layer's highlight before its new candidates are
                    // gathered.
                    fl.SelectedPart = null;
                    selectableParts.AddRange(fl.GetPartsNearTap(new Point(tapCoordinate), searchRadiusMap));
                }
            }

            if (selectableParts.Count > 0)
            {
                if (selectableParts.Count == 1)
                {
                    this.LoadContextPart(selectableParts[0].Key, selectableParts[0].Value, tapPoint);
                }
                else
                {
                    this._lastSelectTapPoint = tapPoint;
                    this.ShowSelectablePartsContextMenu(selectableParts);
                }
            }
        }

        /// <summary>
        /// The wait cursor covers building the view model and is turned off before the modal dialog
        /// opens. Needs _layerManager, so View must already be set.
        /// </summary>
        public void ShowLayerVisibilityForm()
        {
            using (var waitCursor = new WaitCursor())
            {
                waitCursor.Enable();
                using (var layerVisibilityView = new LayerVisibilityView { Owner = (Form)this.View })
                {
                    var viewModel = new LayerVisibilityViewModel(this._layerManager, this._project.Storage);
                    layerVisibilityView.ViewModel = viewModel;
                    waitCursor.Disable();
                    layerVisibilityView.ShowDialog();
                }
            }
        }

        /// <summary>
        /// Opens the parts browser as a modal dialog. If a feature was chosen, its icon index is
        /// taken from the catalog's symbol settings (0 when there are none). The usage is then
        /// cached, the selector refreshed and the part activated. Caching comes first so the
        /// selector shows the new entry and ActivatePart can find the type's index in FeatureTypes.
        /// </summary>
        public void ShowPartBrowser()
        {
            try
            {
                Cursor.Current = Cursors.WaitCursor;

                var catalogManager = Runner.NinjectKernel.Get<CatalogManager>();
                var objectBrowser = new ObjectBrowser(catalogManager);

                using (var pbController = new PartsBrowserController(objectBrowser))
                {
                    using (var partsBrowserForm = new PartsBrowserForm(Runner.NinjectKernel.Get<IconPackReader>()) { Owner = (Form)this.View })
                    {
                        pbController.View = partsBrowserForm;

                        Cursor.Current = Cursors.Default;

                        partsBrowserForm.ShowDialog();
                    }

                    // The wait cursor comes back while the browser's result is processed; the
                    // finally block resets it.
                    Cursor.Current = Cursors.WaitCursor;

                    // obtain a new part if one was selected
                    var selectedFeature = pbController.SelectedFeature;
                    if (selectedFeature != null)
                    {
                        var partType = pbController.CurrentFeatureType;
                        var categoryValues = pbController.SelectedPartCategoryValues;
                        var partTypeAdditionalInfoFields = pbController.CurrentPartTypeAdditionalInfoFields;

                        // ensure the selected feature has an icon
                        var symbolSettings = catalogManager.CurrentCatalog.Storage.GetSymbolSettings(partType.SymbolSettingsKey);
                        // A missing symbol setting falls back to icon 0, so the selector always
                        // has an icon index to draw.
                        partType.IconIndex = symbolSettings != null ? symbolSettings.IconIndex : 0;

                        // cache the part
                        this._partUsageCache.AddPartUsage(partType, selectedFeature, categoryValues, partTypeAdditionalInfoFields);

                        // update the part type selector
                        this.UpdatePartSelector();

                        this.ActivatePart(partType, categoryValues, partTypeAdditionalInfoFields);
                    }
                }
            }
            finally
            {
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Opens the connection if it is closed and subscribes only if it is open afterwards. After
        /// that, each GPS change reports a distance through OnGpsChanged.
        /// </summary>
        public void StartCollectingPoints()
        {
            this._gpsConnection = Runner.NinjectKernel.Get<SerialPortGpsConnection>();
            if (!this._gpsConnection.IsOpen)
            {
                this._gpsConnection.Open();
            }

            if (this._gpsConnection.IsOpen)
            {
                this._gpsConnection.GpsChanged += this.OnGpsChanged;
            }
        }

        /// <summary>
        /// Unhooks the GPS handler. The context feature and its highlight are cleared only when a
        /// context layer is set.
        /// </summary>
        public void StopCollectingPoints()
        {
            if (this._gpsConnection != null)
            {
                this._gpsConnection.GpsChanged -= this.OnGpsChanged;
            }

            if (this._contextLayer != null)
            {
                this._contextLayer.SelectedPart = null;
                this._contextFeature = null;
            }
        }

        /// <summary>
        /// Closing the connection also disables navigation. Opening it does not enable navigation;
        /// that happens through the Navigate menu item. Any exception from Open or Close becomes a
        /// GPS settings prompt.
        /// </summary>
        public void ToggleGpsConnection()
        {
            try
            {
                var gps = Runner.NinjectKernel.Get<SerialPortGpsConnection>();

                if (gps.IsOpen)
                {
                    gps.Close();
                    this.View.UpdateNavigateEnabledState(false);
                }
                else
                {
                    gps.Open();
                }
            }
            catch (Exception)
            {
                this.View.ShowOkPrompt("Check your GPS Settings", "GPS Connection Error");
            }
        }

        /// <summary>
        /// Needs _layerManager, so View must already be set.
        /// </summary>
        public void ZoomToProjectExtent()
        {
            this._layerManager.ZoomToProjectExtent();
        }
        #endregion Public Methods

        #region Methods
        /// <summary>
        /// Each resource is released and its field set to null, so a second call skips what is
        /// already gone.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // a map screen closed while navigating leaves the GPS connection, which outlives it
                this.StopCollectingPoints();

                // clean up the part context menu
                if (this._partContextMenu != null)
                {
                    this._partContextMenu.Dispose();
                    this._partContextMenu = null;
                }

                // clean up the selectable parts context menu
                if (this._selectablePartsContextMenu != null)
                {
                    // Handlers are removed before the menu is disposed so the items no longer
                    // refer back to this controller.
                    foreach (MenuItem item in this._selectablePartsContextMenu.MenuItems)
                    {
                        item.Click -= this.OnSelectablePartMenuItemClicked;
                    }

                    this._selectablePartsContextMenu.Dispose();
                    this._selectablePartsContextMenu = null;
                }

                if (this._layerManager != null)
                {
                    this._layerManager.Dispose();
                    this._layerManager = null;
                }
            }
        }
        /// <summary>
        /// Returns the first non-null value whose key's CategoryName equals attributeName (a
        /// case-sensitive string compare), or null. For example, with values for "Size" and
        /// "Material", asking for "Material" returns the second value.
        /// </summary>
        private static CatalogAttributeValue FindCategoryValue(IEnumerable<CatalogAttributeValue> categoryValues, string attributeName)
        {
            return categoryValues.FirstOrDefault(
                                                 value =>
                                                 value != null && value.CatalogAttributeKey.CategoryName == attributeName);
        }
        /// <summary>
        /// Stores the active part state read by AddNewPart and highlights the type in the selector.
        /// The index is found in the cache's FeatureTypes, so the type should already be cached.
        /// View must be a MapViewForm, or the cast throws. The current map action is disabled and
        /// editing enabled so the user can add the part.
        /// </summary>
        private void ActivatePart(
            CatalogFeatureType featureType, 
            IList<CatalogAttributeValue> categoryValues, 
            IList<InFieldAttribute> additionalInfoFields)
        {
            this._activePartType = featureType;
            this._activePartCategoryValues = categoryValues;
            this._activePartAdditionalInfoFields = additionalInfoFields;

            this.View.SetActivePartTypeIndex(this._partUsageCache.FeatureTypes.IndexOf(featureType));

            ((MapViewForm)this.View).DisableMapAction();
            this.View.UpdateEditEnabledState(true);
        }

        /// <summary>
        /// Items are added in the order Edit, Delete, Navigate. Each handler acts on
        /// _contextFeature and does nothing when it is null.
        /// </summary>
        private void BuildContextMenu()
        {
            // construct part contex menu
            this._partContextMenu = new ContextMenu();
            var editMenu = new MenuItem { Text = "Edit" };
            editMenu.Click += this.OnPartContextMenuEditClick;

            var deleteMenu = new MenuItem { Text = "Delete" };
            deleteMenu.Click += this.OnPartContextMenuDeleteClick;

            var navigateMenu = new MenuItem() { Text = "Navigate" };
            navigateMenu.Click += this.OnPartContextMenuNavigateClick;

            this._partContextMenu.MenuItems.Add(editMenu);
            this._partContextMenu.MenuItems.Add(deleteMenu);
            this._partContextMenu.MenuItems.Add(navigateMenu);
        }

        /// <summary>
        /// Loads the feature from the current project's storage, highlights it through the layer's
        /// SelectedPart, and shows the part menu at the given screen point.
        /// </summary>
        private void LoadContextPart(Key partKey, FeatureLayer featureLayer, System.Drawing.Point contextMenuLocation)
        {
            var projectManager = Runner.NinjectKernel.Get<ProjectManager>();
            var project = projectManager.CurrentProject;

            this._contextFeature = project.Storage.GetFeature(partKey);
            this._contextLayer = featureLayer;
            this._contextLayer.SelectedPart = this._contextFeature.Key;
            
            this.View.ShowContextMenu(this._partContextMenu, contextMenuLocation);
        }

        /// <summary>
        /// Converts the GPS longitude and latitude to a map coordinate. The target is the point
        /// itself for a point feature, or the nearest vertex found on a polyline or polygon. The
        /// geodesic distance from the GPS position to that target is passed to the view.
        /// </summary>
        private void OnGpsChanged(object sender, EventArgs e)
        {
            // convert gps point to a coordinate
            Coordinate gpsCoordinate = this._map.SpatialReference.FromGps(this._gpsConnection.Longitude, this._gpsConnection.Latitude);
            Point gpsPoint = new Point(gpsCoordinate);

            Point searchPoint = null;
            // The context feature can be cleared by a tap, edit or delete while collecting, so
            // an update with no context feature is ignored. Geometry types other than point,
            // polyline and polygon leave searchPoint null.
            if (this._contextFeature == null)
            {
                return;
            }

            switch (this._contextFeature.Geometry.GeometryType)
            {
                case GeometryType.Point:
                    searchPoint = (Point)this._contextFeature.Geometry;
                    break;
                case GeometryType.Polyline:
                    // Filled by GetNearestVertex. Only this coordinate is used afterwards; the
                    // vertex indexes and distance are discarded.
                    Coordinate coordinate = new Coordinate();

                    Polyline polyline = (Polyline)this._contextFeature.Geometry;
                    double distance = 0D;
                    int fromVertexIndex = -1;
                    int toVertexIndex = -1;
                    bool foundPolyline = polyline.GetNearestVertex(
                        gpsCoordinate, 
                        coordinate, 
                        ref fromVertexIndex, 
                        ref toVertexIndex, 
                        ref distance);
                    if (foundPolyline)
                    {
                        searchPoint = new Point(coordinate);
                    }

                    break;
                case GeometryType.Polygon:
                    Coordinate polyCoordinate = new Coordinate();

                    Polygon polygon = (Polygon)this._contextFeature.Geometry;
                    double polyDistance = 0D;
                    int polyFromVertexIndex = -1;
                    int polyToVertexIndex = -1;
                    bool foundPoly = polygon.GetNearestVertex(
                        gpsCoordinate, 
                        polyCoordinate, 
                        ref polyFromVertexIndex, 
                        ref polyToVertexIndex, 
                        ref polyDistance);
                    if (foundPoly)
                    {
                        searchPoint = new Point(polyCoordinate);
                    }

                    break;
            }

            double dataPointDistance = 0;
            // When no target point was found, the reported distance stays 0.
            if (searchPoint != null)
            {
                dataPointDistance = this._map.SpatialReference.GeodesicDistance(gpsPoint, searchPoint);
            }

            // Clamps negative results to 0, so the view never receives a negative distance.
            if (dataPointDistance < 0)
            {
                dataPointDistance = 0;
            }

            this.View.PointCollected(dataPointDistance);
        }

        /// <summary>
        /// Asks for confirmation, using the feature's label text and type name. On Yes the feature
        /// is removed from storage and the context feature cleared; on No nothing changes.
        /// </summary>
        private void OnPartContextMenuDeleteClick(object sender, EventArgs e)
        {
            if (this._contextFeature != null)
            {
                var projectManager = Runner.NinjectKernel.Get<ProjectManager>();

                var projectStorage = projectManager.CurrentProject.Storage;

                FeatureLabel featureLabel = projectStorage.GetFeatureLabel(this._contextFeature.Key);
                DialogResult result =
                    this.View.ShowYesNoPrompt(
                        "Are you sure you want to delete \"" + featureLabel.Text + "\"?",
                        this._contextFeature.FeatureType.Name + " Delete Confirmation");
                if (result == DialogResult.Yes)
                {
                    projectStorage.Remove(this._contextFeature);
                    this._contextFeature = null;
                }
            }
        }

        /// <summary>
        /// Reopens the details workflow with the feature's stored attributes. After the modal
        /// workflow closes, the context feature and its highlight are cleared.
        /// </summary>
        private void OnPartContextMenuEditClick(object sender, EventArgs e)
        {
            if (this._contextFeature != null)
            {
                var projectStorage = Runner.NinjectKernel.Get<ProjectManager>().CurrentProject.Storage;

                var currentTags = projectStorage.GetAttributeListForFeature(this._contextFeature.Key);
                this.ShowPartDetailsWorkflow(this._contextFeature, currentTags);

                this._contextFeature = null;
                if (this._contextLayer != null)
                {
                    this._contextLayer.SelectedPart = null;
                }
            }
        }

        /// <summary>
        /// Only enables navigation in the view. The context feature stays set so OnGpsChanged can
        /// measure the distance to it.
        /// </summary>
        private void OnPartContextMenuNavigateClick(object sender, EventArgs e)
        {
            if (this._contextFeature != null)
            {
                this.View.UpdateNavigateEnabledState(true);
            }
        }

        /// <summary>
        /// Uses the saved tap point, so the part menu opens where the original tap happened rather
        /// than where the selection menu item was.
        /// </summary>
        private void OnSelectablePartMenuItemClicked(object sender, EventArgs e)
        {
            var menuItem = sender as SelectablePartMenuItem;
            if (menuItem != null)
            {
                this.LoadContextPart(menuItem.PartKey, menuItem.FeatureLayer, this._lastSelectTapPoint);
            }
        }

        /// <summary>
        /// While the modal form is open, the map is detached from the form, the map action disabled
        /// and auto-pan turned on. The finally block reverses these steps in order: reattach the
        /// map, restore the previous action, turn auto-pan off. It then cleans up and disposes the
        /// view model and the form, even if loading the part throws.
        /// </summary>
        private void ShowPartDetailsWorkflow(SpatialFeature part, IEnumerable<FeatureAttribute> dataTags)
        {
            PartWorkflowViewModel viewModel = null;
            PartWorkflowForm form = null;

            try
            {
                Cursor.Current = Cursors.WaitCursor;

                ((MapViewForm)this.View).DetachMap();
                ((MapViewForm)this.View).DisableMapAction();
                ((MapViewForm)this.View).AutoPanMap = true;

                form = new PartWorkflowForm { Owner = (Form)this.View };
                viewModel = new PartWorkflowViewModel(this._project, this._layerManager, new MessageBoxPrompter());
                form.ViewModel = viewModel;

                viewModel.Map = this._map;
                viewModel.LoadPart(part, dataTags);

                Cursor.Current = Cursors.Default;
                form.ShowDialog();
            }
            finally
            {
                try
                {
                    // reattaching the map can run out of memory; retry once pending finalizers have run
                    ((MapViewForm)this.View).AttachMap();
                }
                catch (OutOfMemoryException)
                {
                    GC.WaitForPendingFinalizers();
                    ((MapViewForm)this.View).AttachMap();
                }
                
                ((MapViewForm)this.View).RestorePreviousMapAction();
                ((MapViewForm)this.View).AutoPanMap = false;

                // viewModel and form stay null if an exception happens before they are created,
                // hence the checks.
                if (viewModel != null)
                {
                    viewModel.CleanUpAfterPart();
                    viewModel.Dispose();
                }

                if (form != null)
                {
                    form.Dispose();
                }

                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Reuses one menu: old items are unhooked, disposed and cleared. Candidates missing from
        /// storage or without a label are skipped, and a feature found through several layers keeps
        /// only its first layer. For example, A via layer 1, A via layer 2 and B give two items: A
        /// (layer 1) and B. Exactly one remaining item opens the part menu directly; any other
        /// count shows this menu.
        /// </summary>
        private void ShowSelectablePartsContextMenu(IEnumerable<KeyValuePair<Key, FeatureLayer>> selectableParts)
        {
            if (this._selectablePartsContextMenu == null)
            {
                this._selectablePartsContextMenu = new ContextMenu();
            }

            foreach (var item in this._selectablePartsContextMenu.MenuItems)
            {
                var menuItem = item as MenuItem;
                if (menuItem != null)
                {
                    menuItem.Click -= this.OnSelectablePartMenuItemClicked;
                    menuItem.Dispose();
                }
            }

            this._selectablePartsContextMenu.MenuItems.Clear();

            var projectManager = Runner.NinjectKernel.Get<ProjectManager>();
            var project = projectManager.CurrentProject;

            // populate the context menu contents
            foreach (var pair in selectableParts)
            {
                var feature = project.Storage.GetFeature(pair.Key);
                if (feature == null)
                {
                    continue;
                }

                var flb = project.Storage.GetFeatureLabel(feature.Key);
                if (flb != null)
                {
                    var selectionItem = new SelectablePartMenuItem { Text = flb.Text, FeatureLayer = pair.Value, PartKey = feature.Key };

                    selectionItem.Click += this.OnSelectablePartMenuItemClicked;

                    var includesSelectable = false;
                    // The cast holds because only SelectablePartMenuItem instances are added after
                    // the Clear above.
                    foreach (SelectablePartMenuItem item in this._selectablePartsContextMenu.MenuItems)
                    {
                        if (item.PartKey == selectionItem.PartKey)
                        {
                            includesSelectable = true;
                        }
                    }

                    if (!includesSelectable)
                    {
                        this._selectablePartsContextMenu.MenuItems.Add(selectionItem);
                    }
                }
            }

            // default section code block *************************
            if (this._selectablePartsContextMenu.MenuItems.Count == 1)
            {
                var selectionItem = (SelectablePartMenuItem)this._selectablePartsContextMenu.MenuItems[0];
                this.LoadContextPart(selectionItem.PartKey, selectionItem.FeatureLayer, this._lastSelectTapPoint);
            }
            else
            {
                this.View.ShowContextMenu(this._selectablePartsContextMenu, this._lastSelectTapPoint);
            }

            // END default section code block *********************
        }

        /// <summary>
        /// Builds one selector item per cached type that has parts. For each part it joins the
        /// values of up to three browser categories with "; ". For example, Size "2in" and Material
        /// "PVC" give "2in; PVC; ", which is trimmed to "2in; PVC".
        /// </summary>
        private void UpdatePartSelector()
        {
            if (this._partUsageCache == null)
            {
                return;
            }

            var list = new List<PartTypeSelectorItem>();
            foreach (CatalogFeatureType partType in this._partUsageCache.FeatureTypes)
            {
                var parts = this._partUsageCache.GetParts(partType);
                var itemCount = parts.Count;
                // Types with no cached parts get no selector item.
                if (itemCount <= 0)
                {
                    continue;
                }

                var itemBrowserInfoList = new List<string>();
                foreach (var part in parts)
                {
                    var valueList = new List<CatalogAttributeValue>(this._partUsageCache.GetCategoryValues(part));

                    var browserInfo = string.Empty;
                    if (!string.IsNullOrEmpty(partType.BrowserCategory1))
                    {
                        var cv = FindCategoryValue(valueList, partType.BrowserCategory1);
                        if (cv != null)
                        {
                            browserInfo += cv.Value + "; ";
                        }
                    }

                    if (!string.IsNullOrEmpty(partType.BrowserCategory2))
                    {
                        var cv = FindCategoryValue(valueList, partType.BrowserCategory2);
                        if (cv != null)
                        {
                            browserInfo += cv.Value + "; ";
                        }
                    }

                    if (!string.IsNullOrEmpty(partType.BrowserCategory3))
                    {
                        var cv = FindCategoryValue(valueList, partType.BrowserCategory3);
                        if (cv != null)
                        {
                            browserInfo += cv.Value + "; ";
                        }
                    }

                    // Trimming removes ';' and ' ' from both ends, so a part with no matching
                    // category values shows an empty string.
                    itemBrowserInfoList.Add(browserInfo.Trim(new[] { ';', ' ' }));
                }

                var item = new PartTypeSelectorItem(partType.IconIndex, itemCount, itemBrowserInfoList);
                list.Add(item);
            }

            // The icon pack reader lets the view draw each item's icon from its IconIndex.
            var iconPackReader = Runner.NinjectKernel.Get<IconPackReader>();
            this.View.LoadPartTypeSelectorItems(list, iconPackReader);
        }
        #endregion Methods
    }
}
