/*
 * Keeps a project's feature layers and its basemap layers in step with a map control. The
 * constructor subscribes to the project storage's part-type changes and then loads layers. The
 * online imagery basemap is probed on a thread-pool thread, while the cached basemap and one
 * feature layer per stored feature type load on the calling thread. Feature layers are inserted
 * into _layers and the map's layer collection at the same index, ordered points, then polylines,
 * then polygons. Basemaps reach the map only through OnBasemapOpened, which takes a lock because
 * it can run on different threads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security;
using System.Threading;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.MapServices;
using ESRI.ArcGIS.Mobile.WinForms;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Licensing;
using Microsoft.WindowsMobile.Status;
using SELVEREN.Aspect.ArcGIS;

namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    public class MapLayerManager : IDisposable
    {
        #region Fields

        private const string CachedBasemapLayerName = "Cached Basemap";
        /// <summary>
        /// Scale factor passed to Envelope.Resize as the last step of GetExtentOfAllLayers, so the
        /// zoom extent has a margin around the layers.
        /// </summary>
        private const double ExtentResizeFactor = 1.3;
        /// <summary>
        /// Smallest width or height, in map units, that GetExtentOfAllLayers aims for; a zero-size
        /// extent is padded by half of this (25) on each side.
        /// </summary>
        private const int MinExtentSpan = 50;
        private const string WorldImageryLayerName = "Imagery (ArcGIS Online)";
        private readonly LicenseProvision<AspectLicense> _licenseProvision;

        /// <summary>
        /// Basemaps whose tile cache has opened, appended by OnBasemapOpened under _basemapLock and
        /// closed in Dispose.
        /// </summary>
        private readonly List<TileMapLayer> _basemapLayers = new List<TileMapLayer>();
        private readonly object _basemapLock = new object();
        /// <summary>
        /// InsertLayer puts each layer at the same index here and in _map.MapLayers, so the
        /// ordering computed from this list also sets the layer order in the map.
        /// </summary>
        private readonly List<MapLayerEx> _layers = new List<MapLayerEx>();

        private readonly Map _map;
        private readonly ProjectStorage _projectStorage;
        private readonly Resolution _resolution;

        #endregion

        #region Constructor

        /// <exception cref="ArgumentNullException"><paramref name="projectStorage" /> is <see langword="null" />.</exception>
        public MapLayerManager(ProjectStorage projectStorage, Map map, Resolution resolution, LicenseProvision<AspectLicense> licenseProvision)
        {
            // Only projectStorage and map are checked; a null licenseProvision just means
            // LoadOnlineBasemaps adds no online basemap.
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }

            if (map == null)
            {
                throw new ArgumentNullException("map");
            }

            _map = map;
            _resolution = resolution;
            _licenseProvision = licenseProvision;
            _projectStorage = projectStorage;

            SubscribeToStorage();
            // Returns before the online basemap check finishes, because that check is queued to
            // the thread pool.
            LoadLayers();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Tri-state: true when every layer shows labels, null when only some do, false when none
        /// do; with an empty list All is true, so the result is true.
        /// </summary>
        public bool? AllLabelsVisible
        {
            get
            {
                if (Layers == null)
                {
                    return false;
                }
                if (Layers.All(l => l.ShowLabels))
                {
                    return true;
                }
                return (Layers.Any(l => l.ShowLabels)) ? (bool?)null : false;
            }
            set
            {
                // ShowAllLabelLayers changes only visible layers, so after setting true this
                // getter can still return null if a hidden layer has labels off; assigning null
                // does nothing.
                if (value == true)
                {
                    ShowAllLabelLayers();
                }
                else if (value == false)
                {
                    HideAllLabelLayers();
                }
            }
        }

        /// <summary>
        /// Same tri-state rule as AllLabelsVisible, applied to layer visibility; setting null
        /// leaves every layer unchanged.
        /// </summary>
        public bool? AllLayersVisible
        {
            get
            {
                if (Layers == null)
                {
                    return false;
                }
                if (Layers.All(ol => ol.Visible))
                {
                    return true;
                }
                return (Layers.Any(ol => ol.Visible)) ? (bool?)null : false;
            }
            set
            {
                if (value == true)
                {
                    ShowAllObjectLayers();
                }
                else if (value == false)
                {
                    HideAllObjectLayers();
                }
            }
        }

        /// <summary>
        /// Returns the internal list itself, so changes made by callers change the manager's own
        /// state.
        /// </summary>
        public IList<TileMapLayer> BasemapLayers
        {
            get { return _basemapLayers; }
        }

        /// <summary>
        /// Set by LoadCachedBasemap; null when LayerFactory returns no cached basemap for the
        /// project.
        /// </summary>
        public TileCacheMapLayer CachedBasemapLayer { get; private set; }

        public IList<MapLayerEx> Layers
        {
            get { return _layers; }
        }

        #endregion

        #region Public methods

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Map drawing is switched off through Invoke on the map control, then each layer is
        /// marked; UnfreezeLayers reverses the steps in the opposite order, so drawing comes back
        /// only after the layers are released.
        /// </summary>
        public void FreezeLayers()
        {
            _map.Invoke((Action)(() => _map.DisableDrawing()));
            foreach (MapLayerEx lyr in Layers)
            {
                lyr.DisableDraw = true;
                lyr.Frozen = true;
            }
        }

        public void HideAllLabelLayers()
        {
            if (Layers == null)
            {
                return;
            }
            // Only visible layers are changed; hidden layers keep their label setting.
            foreach (MapLayerEx layer in Layers.Where(layer => layer.Visible))
            {
                layer.ShowLabels = false;
            }
        }

        public void HideAllObjectLayers()
        {
            if (Layers == null)
            {
                return;
            }
            foreach (MapLayerEx layer in Layers)
            {
                layer.Visible = false;
            }
        }

        public void ShowAllLabelLayers()
        {
            if (Layers == null)
            {
                return;
            }
            foreach (MapLayerEx layer in Layers.Where(layer => layer.Visible))
            {
                layer.ShowLabels = true;
            }
        }

        public void ShowAllObjectLayers()
        {
            if (Layers == null)
            {
                return;
            }
            foreach (MapLayerEx layer in Layers)
            {
                layer.Visible = true;
            }
        }

        /// <summary>
        /// Also clears DisableDraw on layers that AddNewLayer added with drawing off, so new layers
        /// first draw here.
        /// </summary>
        public void UnfreezeLayers()
        {
            foreach (MapLayerEx lyr in Layers)
            {
                lyr.Frozen = false;
                lyr.DisableDraw = false;
            }
            _map.Invoke((Action)(() => _map.EnableDrawing()));
        }

        /// <summary>
        /// Uses the padded union of feature-layer extents; the cached basemap's full extent is used
        /// only when no feature layer has an extent and that basemap is visible. If neither is
        /// available, the map extent is left unchanged.
        /// </summary>
        public void ZoomToProjectExtent()
        {
            Envelope extent = GetExtentOfAllLayers();
            if (extent == null && CachedBasemapLayer != null && CachedBasemapLayer.Visible)
            {
                extent = CachedBasemapLayer.FullExtent;
            }

            if (extent != null)
            {
                _map.Invoke((Action)(() => _map.Extent = extent));
            }
        }

        /// <summary>
        /// Feature layers are removed from the map and disposed; basemaps are removed, their
        /// handlers detached and then closed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                UnsubscribeFromStorage();


                if (_layers != null)
                {
                    foreach (MapLayerEx layer in _layers)
                    {
                        _map.MapLayers.Remove(layer);
                        layer.Dispose();
                    }
                }

                if (_basemapLayers != null)
                {
                    foreach (TileMapLayer layer in _basemapLayers)
                    {
                        _map.MapLayers.Remove(layer);
                        layer.TileRequestError -= OnBasemapTileRequestError;
                        layer.TileCacheOpened -= OnBasemapOpened;
                        layer.Close();

                    }
                }
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Asks the layer that raised the tile error to resume, so one failed tile request does not
        /// stop the basemap from loading.
        /// </summary>
        private static void OnBasemapTileRequestError(object sender, TileMapLayerErrorEventArgs e)
        {
            TileMapLayer layer = sender as TileMapLayer;
            if (layer == null)
            {
                return;
            }

            layer.ResumeOnError();
        }

        /// <summary>
        /// Attached geometry layers are inserted before their part layer, each placed by its own
        /// geometry type. All of them start with DisableDraw set, so callers bracket this with
        /// FreezeLayers and UnfreezeLayers.
        /// </summary>
        private void AddNewLayer(LayerKey layerKey, GeometryType geometryType)
        {
            FeatureLayer layer = LayerFactory.GetPartLayer(layerKey, geometryType, _projectStorage, _resolution);
            IList<AttachedGeometryLayer> attachedLayers = LayerFactory.GetAttachedGeometryLayers(layer, _projectStorage, _resolution);

            foreach (AttachedGeometryLayer attLayer in attachedLayers)
            {
                attLayer.DisableDraw = true;
                InsertLayer(attLayer);
            }

            layer.AttachedGeometryLayers = attachedLayers;

            layer.DisableDraw = true;
            InsertLayer(layer);
        }

        /// <summary>
        /// Points go to index 0, polylines before the first polyline or after the last point, and
        /// polygons before the first polygon or after the last line or point. Any other geometry
        /// type keeps index -1, so that layer is added to neither list.
        /// </summary>
        private void InsertLayer(MapLayerEx layer)
        {
            int insertIndex = -1;
            switch (layer.GeometryType)
            {
                // Example: with [P1, L1, G1], a new point goes in at 0, giving [P2, P1, L1, G1]; a
                // new polyline takes index 1, the index of L1.
                case GeometryType.Point:
                    insertIndex = 0;
                    break;
                case GeometryType.Polyline:
                    insertIndex = GetInsertIndexForPolylineMultilayer();
                    break;
                case GeometryType.Polygon:
                    insertIndex = GetInsertIndexForPolygonMultilayer();
                    break;
            }
            if (insertIndex != -1)
            {
                _layers.Insert(insertIndex, layer);
                _map.MapLayers.Insert(insertIndex, layer);
            }
        }

        /// <summary>
        /// Fallback order when there is no polygon yet: after the last polyline, else after the
        /// last point, else 0. Example: [P1, P2] gives IndexOf(P2) + 1 = 2.
        /// </summary>
        private int GetInsertIndexForPolygonMultilayer()
        {
            if (_layers.Count == 0)
            {
                return 0;
            }

            MapLayerEx firstPolygonLayer = _layers.FirstOrDefault(l => l.GeometryType == GeometryType.Polygon);
            if (firstPolygonLayer == null)
            {
                MapLayerEx lastPolylineLayer = _layers.LastOrDefault(l => l.GeometryType == GeometryType.Polyline);
                if (lastPolylineLayer == null)
                {
                    MapLayerEx lastPointLayer = _layers.LastOrDefault(l => l.GeometryType == GeometryType.Point);
                    if (lastPointLayer == null)
                    {
                        return 0;
                    }
                    return _layers.IndexOf(lastPointLayer) + 1;
                }
                return _layers.IndexOf(lastPolylineLayer) + 1;
            }
            return _layers.IndexOf(firstPolygonLayer);
        }

        /// <summary>
        /// Without a polyline the layer goes right after the last point layer, or at 0 when there
        /// are no points, so it always sits above all polygons.
        /// </summary>
        private int GetInsertIndexForPolylineMultilayer()
        {
            MapLayerEx firstPolylineLayer = _layers.FirstOrDefault(l => l.GeometryType == GeometryType.Polyline);
            if (firstPolylineLayer == null)
            {
                if (_layers.Count == 0)
                {
                    return 0;
                }
                MapLayerEx lastPointLayer = _layers.LastOrDefault(l => l.GeometryType == GeometryType.Point);
                if (lastPointLayer == null)
                {
                    return 0;
                }
                return _layers.IndexOf(lastPointLayer) + 1;
            }
            return _layers.IndexOf(firstPolylineLayer);
        }

        /// <summary>
        /// Returns null when no layer reports a full extent; otherwise it returns the union, padded
        /// to at least MinExtentSpan on one axis and then scaled by ExtentResizeFactor.
        /// </summary>
        private Envelope GetExtentOfAllLayers()
        {
            Envelope extent = null;
            foreach (MapLayerEx myLayer in _layers)
            {
                Envelope env = myLayer.FullExtent;
                if (env != null)
                {
                    if (extent == null)
                    {
                        // The first envelope is cloned so that the later Union calls do not modify
                        // that layer's own FullExtent.
                        extent = (Envelope)env.Clone();
                    }
                    else
                    {
                        extent.Union(env);
                    }
                }
            }

            if (extent != null)
            {
                //extent might be empty, points might be unplaced
                if (Math.Abs(extent.Width - 0) < Double.Epsilon || Math.Abs(extent.Height - 0) < Double.Epsilon)
                {
                    // Example: a single point at (100, 200) gives the envelope (75, 175, 125,
                    // 225). If only one side is zero, both axes still grow by 50; for example,
                    // width 0 and height 100 become 50 by 150.
                    extent = new Envelope(extent.XMin - MinExtentSpan / 2.0, extent.YMin - MinExtentSpan / 2.0, extent.XMax + MinExtentSpan / 2.0, extent.YMax + MinExtentSpan / 2.0);
                }
                else if (extent.Width < MinExtentSpan)
                {
                    // Only one axis is adjusted because of the else-if. Example: width 30 gives a
                    // shortfall of 20, so 10 is passed to ResizeX.
                    double widthExtra = MinExtentSpan - extent.Width;
                    double leftRight = widthExtra / 2.0;
                    extent.ResizeX(leftRight);
                }
                else if (extent.Height < MinExtentSpan)
                {
                    double heightExtra = MinExtentSpan - extent.Height;
                    double topBottom = heightExtra / 2.0;
                    extent.ResizeY(topBottom);
                }

                extent.Resize(ExtentResizeFactor);
            }

            return extent;
        }

        /// <summary>
        /// The handler is detached from the previous cached layer before that layer is replaced, so
        /// the replaced layer is no longer handled by OnBasemapOpened. The new layer reaches the
        /// map only when its cache opens.
        /// </summary>
        private void LoadCachedBasemap()
        {
            Guid projectId = _projectStorage.GetProjectInfo().Id;
            if (CachedBasemapLayer != null)
            {
                CachedBasemapLayer.TileCacheOpened -= OnBasemapOpened;
            }

            CachedBasemapLayer = LayerFactory.GetCachedBasemap(projectId, CachedBasemapLayerName);
            if (CachedBasemapLayer != null)
            {
                CachedBasemapLayer.TileCacheOpened += OnBasemapOpened;
                CachedBasemapLayer.Open();
            }
        }

        private void LoadLayers()
        {
            // The online check makes a blocking HTTP request with a timeout of up to 15 seconds,
            // so it runs off the calling thread; this is why OnBasemapOpened needs its lock.
            ThreadPool.QueueUserWorkItem(o => LoadOnlineBasemaps());
            LoadCachedBasemap();
            LoadPartLayers();
        }

        /// <summary>
        /// The ISO product level needs LicenseState.Licensed, while the two ArcGIS levels are
        /// accepted in any license state.
        /// </summary>
        private void LoadOnlineBasemaps()
        {
            if (_licenseProvision != null && 
                ((_licenseProvision.LicenseState == LicenseState.Licensed && _licenseProvision.License.ProductLevel == AspectProductLevel.ISO) ||
                 (_licenseProvision.License.ProductLevel == AspectProductLevel.ArcGISRDTAOO) ||
                 (_licenseProvision.License.ProductLevel == AspectProductLevel.ArcGISDirect)))
            {
                if (ConnectionStatus.InternetConnectionActive)
                {
                    try
                    {
                        // Any cellular data system counts as slow, which raises the probe timeout
                        // from 4000 ms to 15000 ms.
                        bool gprs = SystemState.CellularSystemAvailableEdge
                                    || SystemState.CellularSystemAvailableGprs
                                    || SystemState.CellularSystemAvailableHsdpa
                                    || SystemState.CellularSystemAvailableUmts;
                        var request = (HttpWebRequest) WebRequest.Create(BasemapUrl.WorldImagery);
                        request.Timeout = gprs ? 15000 : 4000;
                        request.Credentials = CredentialCache.DefaultCredentials;
                        if (request.Proxy != null)
                        {
                            request.Proxy.Credentials = CredentialCache.DefaultCredentials;
                        }

                        // The request only probes the service; the basemap layer is created only
                        // when the service answers OK, and it starts hidden.
                        using (var response = (HttpWebResponse) request.GetResponse())
                        {
                            if (response.StatusCode == HttpStatusCode.OK)
                            {
                                var basemap = new TileServiceMapLayer(BasemapUrl.WorldImagery, "\\Temp\\Basecache")
                                              {
                                                  Name = WorldImageryLayerName,
                                                  Visible = false
                                              };
                                basemap.TileCacheOpened += OnBasemapOpened;
                                basemap.Open();
                                basemap.TileRequestError += OnBasemapTileRequestError;
                            }
                        }
                    }
                    catch (WebException)
                    {
                    }
                    catch (SecurityException)
                    {
                    }
                    catch (InvalidOperationException)
                    {
                    }
                    catch (NotSupportedException)
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Adds one part layer, plus its attached geometry layers, for each feature type in
        /// storage, with drawing frozen until all are inserted.
        /// </summary>
        private void LoadPartLayers()
        {
            FreezeLayers();
            IList<SpatialFeatureType> spatialFeatureLayerKeys = _projectStorage.GetFeatureLayerList();
            foreach (SpatialFeatureType partLayerKey in spatialFeatureLayerKeys)
            {
                AddNewLayer(partLayerKey.LayerKey, partLayerKey.GeometryType);
            }
            UnfreezeLayers();
        }

        /// <summary>
        /// Can be raised for the cached basemap on the loading thread and for the online basemap
        /// from the pool thread; the lock keeps the count check and the Add to _basemapLayers
        /// together, and map changes go through Invoke.
        /// </summary>
        private void OnBasemapOpened(object sender, EventArgs e)
        {
            lock (_basemapLock)
            {
                var baseMap = sender as TileMapLayer;
                if (baseMap == null)
                {
                    return;
                }

                _map.Invoke((Action)(() => _map.MapLayers.Add(baseMap)));

                // Only the first basemap to open sets the extent, and only when there are no
                // feature layers. For example, if the cached basemap opens first in an empty
                // project, a later online basemap finds a count of 1 and leaves the extent alone.
                if (_layers.Count == 0 && _basemapLayers.Count == 0)
                {
                    _map.Invoke((Action)(() => _map.Extent = baseMap.FullExtent));
                }

                _basemapLayers.Add(baseMap);
            }
        }

        /// <summary>
        /// Modify events are ignored. Add builds the layer for the new part type, and Delete
        /// removes the layer whose name matches the part type name.
        /// </summary>
        private void OnPartTypeChanged(object sender, FeatureTypeChangedEventArgs e)
        {
            if (e.DataChangeType == DataChangeType.Modify)
            {
                return;
            }

            if (e.DataChangeType == DataChangeType.Add)
            {
                FreezeLayers();
                AddNewLayer(new LayerKey(e.CurrentPartTypeName, e.PartTypeCatalogId), e.GeometryType);
                UnfreezeLayers();

                // Attached layers count too, so the zoom happens only when the added part type
                // leaves exactly one layer, as when the first part type has no attached layers.
                if (_layers.Count == 1)
                {
                    ZoomToProjectExtent();
                }
            }

            if (e.DataChangeType == DataChangeType.Delete)
            {
                RemoveLayer(e.CurrentPartTypeName);
            }
        }

        /// <summary>
        /// Matches the first layer whose Name equals the part type name and removes it from both
        /// lists; if nothing matches, nothing changes.
        /// </summary>
        private void RemoveLayer(string partTypeName)
        {
            MapLayerEx layer = _layers.Find(pl => pl.Name == partTypeName);
            if (layer != null)
            {
                _layers.Remove(layer);
                _map.MapLayers.Remove(layer);
            }
        }

        private void SubscribeToStorage()
        {
            _projectStorage.PartTypeChanged += OnPartTypeChanged;
        }

        /// <summary>
        /// Called from Dispose, so storage events no longer reach this manager after disposal.
        /// </summary>
        private void UnsubscribeFromStorage()
        {
            _projectStorage.PartTypeChanged -= OnPartTypeChanged;
        }

        #endregion
    }
}
