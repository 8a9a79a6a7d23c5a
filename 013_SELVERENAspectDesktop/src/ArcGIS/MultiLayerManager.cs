/*
 * Manages the map's layers for a project view: basemap tile layers and paired features/labels
 * layers (MultiLayer), kept in a geometry-based order both in the ESRI map's layer collection and
 * in the ObjectLayers list. Adding a multilayer places its features layer by geometry type and its
 * labels layer at the end of the map collection, hooks its events, and loads its stored settings
 * through the project storage, which also persists the active basemap and each basemap's opacity.
 * MultiLayer property changes flow into OnPropertyChanged, which updates the shared selection, the
 * EditEnabledLayers ID list, the cached graphic totals and the tri-state all-layers flags. An add
 * lock saves each layer's edit state into a dictionary in EnableAddLock and restores it in
 * DisableAddLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Tasks;
using GalaSoft.MvvmLight;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using Ninject;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
	/// <summary>
	/// Acts as a bindable view model: every state change it owns is announced through
	/// RaisePropertyChanged so tri-state checkboxes and counters refresh.
	/// </summary>
	public class MultiLayerManager : ViewModelBase, ILayerManager
	{
		private readonly IEsriMap _map;
		private readonly LayerCollection _mapLayers;
		private ObservableCollection<MultiLayer> _objectLayers;
		private IList<Graphic> _selectedGraphics;
		/// <summary>
		/// Cached sums for TotalGraphics and TotalVisibleGraphics; null means the sum must be
		/// recomputed on the next read.
		/// </summary>
		private int? _totalGraphics;
		private int? _totalVisible;
		private SymbolSettingsViewModel _selectedSymbolSettings;
		private TiledMapServiceLayer _activeBasemapLayer;
		private ObservableCollection<TiledMapServiceLayer> _mapMultiLayers;

		/// <summary>
		/// Only the layer collection is checked for null; map and storage are used without a check
		/// in later calls.
		/// </summary>
		public MultiLayerManager(LayerCollection mapLayerCollection, IEsriMap map, IProjectStorage storage)
		{
			if (mapLayerCollection == null) throw new ArgumentNullException("mapLayerCollection");
			ObjectLayers = new ObservableCollection<MultiLayer>();
			BasemapLayers = new ObservableCollection<TiledMapServiceLayer>();
			EditEnabledLayers = new ObservableCollection<string>();
			_mapLayers = mapLayerCollection;
			_map = map;
			_storage = storage;
			// Subscribing here means SelectedPartChanged always has at least this handler, which
			// OnPropertyChanged relies on when it raises the event without a null check.
			SelectedPartChanged += OnSelectedPartChanged;

			// Lets removals done directly on ObjectLayers also take the layers off the native map.
			ObjectLayers.CollectionChanged += OnObjectLayersCollectionChanged;
		}

		public event EventHandler<GraphicMouseButtonEventArgs> GraphicLeftClick;

		public event EventHandler<GraphicMouseButtonEventArgs> GraphicRightClick;

		public event SelectedPartEventHandler SelectedPartChanged;

		public TiledMapServiceLayer ActiveBasemapLayer
		{
			get { return _activeBasemapLayer; }
			// Exactly one basemap is shown at a time. Assigning the same layer again hides it and
			// then shows it, ending visible.
			set
			{
				var oldValue = _activeBasemapLayer;
				_activeBasemapLayer = value;

				//turn visibility off on old active layer
				if (oldValue != null) oldValue.Visible = false;

				//turn visibility on for new active layer
				if (_activeBasemapLayer != null) _activeBasemapLayer.Visible = true;

				RaisePropertyChanged("ActiveBasemapLayer");

				// A null active basemap is stored as an empty ID, so the saved setting is cleared
				// rather than left pointing at the old layer.
				string id = string.Empty;
				if (_activeBasemapLayer != null) id = _activeBasemapLayer.ID;

				_storage.SaveSetting("ActiveBasemap", id, s => s);
			}
		}
		
		private bool _addLockEnabled;
		 /// <summary>
		 /// True while EnableAddLock is in effect. Only EnableAddLock and DisableAddLock change it.
		 /// </summary>
		 public bool AddLockEnabled
		{
			get
			{
				return _addLockEnabled;
			}
			private set
			{
				_addLockEnabled = value;
				RaisePropertyChanged("AddLockEnabled");
			}
		}

		/// <summary>
		/// Tri-state for a checkbox: true when every layer shows labels, null when only some do,
		/// false when none do. With zero layers, All is vacuously true, so the getter returns true.
		/// </summary>
		public bool? AllLabelsVisible
		{
			get
			{
				if (ObjectLayers == null)
				{
					return false;
				}

				if (ObjectLayers.All(ol => ol.LabelsVisible))
				{
					return true;
				}
				if (ObjectLayers.Any(ol => ol.LabelsVisible))
				{
					return null;
				}
				return false;
			}
			// Assigning null, the indeterminate state, changes nothing. Only layers whose features
			// are visible are affected.
			set
			{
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
		/// Same tri-state rule as AllLabelsVisible, applied to EditEnabled. OnPropertyChanged
		/// raises its change whenever any layer's EditEnabled changes.
		/// </summary>
		public bool? AllLayersSelectable
		{
			get
			{
				if (ObjectLayers == null)
				{
					return false;
				}

				if (ObjectLayers.All(ol => ol.EditEnabled))
				{
					return true;
				}
				if (ObjectLayers.Any(ol => ol.EditEnabled))
				{
					return null;
				}
				return false;
			}
			set
			{
				if (value == true)
				{
					EnableSelectOnAllLayers();
				}
				else if (value == false)
				{
					DisableSelectOnAllLayers();
				}
			}
		}
		/// <summary>
		/// Same tri-state rule applied to FeaturesVisible. Unlike the labels and selection setters,
		/// setting it touches every layer, hidden ones included.
		/// </summary>
		public bool? AllLayersVisible 
		{
			get 
			{
				if(ObjectLayers==null)
				{
					return false;
				}

				if(ObjectLayers.All(ol => ol.FeaturesVisible))
				{
					return true;
				}
				if(ObjectLayers.Any(ol => ol.FeaturesVisible))
				{
					return null;
				}
				return false;
			}
			set
			{
				if(value == true)
				{
					ShowAllObjectLayers();
				}
				else if(value == false)
				{
					HideAllObjectLayers();
				}
			}
		}

		public Envelope BasemapExtent
		{
			get
			{
				foreach (MultiLayer l in _objectLayers)
				{
					var layer = l.FeaturesLayer;
				}

				return null;
			}
		}

		public ObservableCollection<TiledMapServiceLayer> BasemapLayers
		{
			// Created lazily, so it never returns null even before the constructor assigns it.
			get { return _mapMultiLayers ?? (_mapMultiLayers = new ObservableCollection<TiledMapServiceLayer>()); }
			private set
			{
				_mapMultiLayers = value;
				RaisePropertyChanged("BasemapLayers");
			}
		}

		private ObservableCollection<string> _editEnabledLayers;

		/// <summary>
		/// Holds the IDs of the features and labels layers of each edit-enabled multilayer, usually
		/// added and removed in pairs. A labels ID is dropped while that layer's labels are hidden.
		/// </summary>
		public ObservableCollection<string> EditEnabledLayers
		{
			get { return _editEnabledLayers; }
			private set
			{
				_editEnabledLayers = value;
				RaisePropertyChanged("EditEnabledLayers");
			}
		}

		public Envelope FeaturesExtent
		{
			get 
			{
				// Starts at null so the first layer's FullExtent seeds the union. With no layers
				// the result is null.
				Envelope featuresExtent = null;

				foreach (MultiLayer l in _objectLayers)
				{
					var layer = l.FeaturesLayer;

					featuresExtent = featuresExtent == null ? l.FullExtent : featuresExtent.Union(l.FullExtent);
				}

				return featuresExtent;
			}
		}

		public bool HasEditableLayer 
		{
			get
			{
				return _objectLayers.Any(layer => layer.EditEnabled);
			}
		}

		public bool HasLayerFilters 
		{
			get 
			{
				// Layers without a features layer are skipped before their Filter is read.
				return ObjectLayers != null && ObjectLayers.Where(layer => layer.FeaturesLayer!=null).Any(layer => layer.FeaturesLayer.Filter!=null);
			}
		}

		public ObservableCollection<MultiLayer> ObjectLayers
		{
			get { return _objectLayers; }
			private set
			{
				_objectLayers = value;
				RaisePropertyChanged("ObjectLayers");
			}
		}

		public IList<Graphic> SelectedGraphics
		{
			get { return _selectedGraphics; }
			private set
			{
				_selectedGraphics = value;

				RaisePropertyChanged("SelectedGraphics");
			}
		}

		public SymbolSettingsViewModel SelectedSymbolSettings
		{
			get { return _selectedSymbolSettings; }
			set
			{
				_selectedSymbolSettings = value;
				RaisePropertyChanged("SelectedSymbolSettings");
			}
		}

		public int? TotalGraphics
		{
			// Cached sum. It is reset to null when layers are added or removed or when a layer
			// reports AllGraphics changes.
			get { return _totalGraphics ?? (_totalGraphics = ObjectLayers.Sum(layer => layer.TotalGraphics)); }
		}

		public int TotalSelectedGraphics
		{
			get
			{
				// Not cached: it is recomputed on every read by flattening each layer's non-null
				// selection.
				return ObjectLayers.Where(layer => layer.SelectedGraphics != null).SelectMany(layer => layer.SelectedGraphics).Count();
			}
		}

		public int? TotalVisibleGraphics
		{
			// Reset by AddMultiLayer, RemoveMultiLayer, and by VisibleGraphics or FeaturesVisible
			// changes.
			get { return _totalVisible ?? (_totalVisible = ObjectLayers.Sum(layer => layer.TotalVisibleGraphics)); }
		}

		/// <summary>
		/// Get a single layer of the multilayer that's associated with the passed in
		/// layerId. If no layer by the associated id can be found, null is returned.
		/// </summary>
		/// <param name="layerId"></param>
		public virtual MultiLayer GetLayer(string layerId)
		{
			// Matches on LayerId with ordinal string equality; the first match wins.
			return _objectLayers.FirstOrDefault(layer => layer.LayerId == layerId);
		}

		public void AddBasemapLayer(TiledMapServiceLayer layer)
		{
			bool hasSetting = false;
			// The converter runs only when GetSetting hands a value to it, so hasSetting tells
			// whether an opacity was ever stored. An empty stored string yields full opacity 1.
			double opacity = _storage.GetSetting(ReservedSettings.GetOpacitySettingId(layer), s =>
			{
				hasSetting = true;
				if (!string.IsNullOrEmpty(s)) return Convert.ToDouble(s);
				return 1d;
			});

			// Without a stored setting, the layer keeps its own opacity.
			if (hasSetting) layer.Opacity = opacity;
			
			// From now on every opacity change is persisted by OnBasemapLayerPropertyChanged.
			layer.PropertyChanged += OnBasemapLayerPropertyChanged;

			// Index 0 puts the basemap beneath every other layer on the map; later entries in the
			// collection are drawn above earlier ones.
			_mapLayers.Insert(0, layer);
			BasemapLayers.Add(layer);
		}

		public void AddMultiLayer(MultiLayer multiLayer)
		{
			if (multiLayer == null) throw new ArgumentNullException("multiLayer");

			// A layer that fails to initialize removes itself through OnLayerInitializationFailed.
			multiLayer.FeaturesLayer.InitializationFailed += OnLayerInitializationFailed;

			// Inserts into both the map collection and ObjectLayers before the event hooks below.
			InsertMultiLayer(multiLayer);

			multiLayer.PropertyChanged += OnPropertyChanged;
			multiLayer.ZoomToFilterRequest += OnZoomToFilterRequest;
			multiLayer.CopyFilterRequest += OnCopyFilterRequest;

			if (AddLockEnabled)
			{
				// Records the edit state the layer arrived with so UnlockLayers can restore it.
				// Dictionary.Add throws if the same MultiLayer is added twice while the lock is
				// on.
				_preAddLockEditability.Add(multiLayer, multiLayer.EditEnabled);
				multiLayer.EditEnabled = false;
				multiLayer.Locked = true;
			}
			else
			{
				// Outside the lock, only layers that are editable and already edit-enabled get
				// their two IDs listed.
				if (multiLayer.IsEditable && multiLayer.EditEnabled)
				{
					EditEnabledLayers.Add(multiLayer.FeaturesLayer.ID);
					EditEnabledLayers.Add(multiLayer.LabelsLayer.ID);
				}
			}

			GraphicsLayer featuresLayer = multiLayer.FeaturesLayer;
			if (featuresLayer != null)
			{
				featuresLayer.MouseRightButtonUp += OnMultiLayerRightClick;
				featuresLayer.MouseLeftButtonDown += OnMouseDown;
			}

			multiLayer.LabelsLayer.MouseRightButtonUp += OnMultiLayerRightClick;
			multiLayer.LabelsLayer.MouseLeftButtonDown += OnMouseDown;

			// Settings are loaded after the handlers are attached, so changes made while loading
			// reach OnPropertyChanged.
			multiLayer.LoadSettings(_storage);

			// New layers change both totals, so both caches are cleared and both properties are
			// announced.
			_totalVisible = null;
			_totalGraphics = null;
			
			RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalGraphics));
			RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalVisibleGraphics));
		}

		public void DisableAddLock()
		{
			// Returning early matters because UnlockLayers reads the dictionary, which exists only
			// after LockLayers has run.
			if (AddLockEnabled == false) return;
			UnlockLayers();
			AddLockEnabled = false;
		}

		public void DisableFilters()
		{
			foreach (MultiLayer layer in _objectLayers)
			{
				layer.DisableFilter();
			}
		}

		public void EnableAddLock(string layerId)
		{
			EnableAddLock(layerId, string.Empty);
		}

		/// <summary>
		/// Puts the map into a mode where only the layer with layerId may be edited. The owning
		/// part's layer, if found, is locked as well. An unknown layerId does nothing at all.
		/// </summary>
		public void EnableAddLock(string layerId, string owningPartLayerId)
		{
			MultiLayer addLockLayer = _objectLayers.FirstOrDefault(layer => layer.LayerId == layerId);
			if (addLockLayer == null) return;

			MultiLayer owningPartLayer = _objectLayers.FirstOrDefault(layer => layer.LayerId == owningPartLayerId);
			if (owningPartLayer != null) owningPartLayer.Locked = true;

			// Already locked: editing moves from the first edit-enabled layer to the target. Each
			// EditEnabled change is made with Locked briefly false and then set back to true.
			if (AddLockEnabled)
			{
				if (addLockLayer.EditEnabled) return;
				MultiLayer otherLayer = _objectLayers.FirstOrDefault(layer => layer.EditEnabled);
				if (otherLayer != null)
				{
					otherLayer.Locked = false;
					otherLayer.EditEnabled = false;
					otherLayer.Locked = true;
				}

				addLockLayer.Locked = false;
				addLockLayer.EditEnabled = true;
				addLockLayer.Locked = true;
			}
			else
			{
				// First activation: every layer, the target included, has its edit state saved,
				// has editing turned off and is locked.
				addLockLayer.Locked = true;
				LockLayers(false);
				AddLockEnabled = true;
			}
		}

		public void EnableFilters()
		{
			foreach (MultiLayer layer in _objectLayers)
			{
				layer.EnableFilter();
			}
		}

		public IList<MultiLayer> FindAttachedGeometryLayers(string layerId, Guid catalogID)
		{
			// Keeps only attached geometry layers whose LayerKey maps to layerId. The result is a
			// new list, empty when nothing matches.
			return _objectLayers
				.Where(layer=>layer.FeaturesLayer is AttachedGeometryLayer)
				.Select(layer=>new { layer=layer, attachedGeometryGraphicsLayer = layer.FeaturesLayer as AttachedGeometryLayer })
				.Where(a=>LayerHelper.GetLayerId(a.attachedGeometryGraphicsLayer.LayerKey)==layerId)
				.Select(a=>a.layer)
				.ToList();
		}

		public LabelGraphic FindLabelGraphicFromProjectPart(SpatialFeature part)
		{
			// Returns null when no layer exists for the part's feature type.
			MultiLayer layer = GetLayer(part.FeatureType.LayerKey);
			if (layer == null) return null;

			return layer.LabelsLayer.FindGraphic(part.Key);
		}

		public SpatialFeatureLayer FindParentLayer(SpatialFeature feature)
		{
			// Compares the IDs derived from both layer keys and returns the first spatial feature
			// layer that matches, or null.
			return _objectLayers.Where(layer => layer.FeaturesLayer is SpatialFeatureLayer)
				.Select(layer => new { layer = layer, featuresLayer = (SpatialFeatureLayer)layer.FeaturesLayer })
				.Where(a=> LayerHelper.GetLayerId(a.featuresLayer.LayerKey) == LayerHelper.GetLayerId(feature.FeatureType.LayerKey))
				.Select(a=>a.featuresLayer)
				.FirstOrDefault();
		}

		public SpatialFeatureGraphic FindPartGraphicFromProjectPart(SpatialFeature part)
		{
			// Each lookup step returns null instead of throwing: no part or key, no layer, a
			// features layer that is not a SpatialFeatureLayer, or a key absent from AllGraphics.
			if (part == null || part.Key == null) return null;

			MultiLayer layer = GetLayer(part.FeatureType.LayerKey);
			if (layer == null) return null;
			SpatialFeatureLayer featuresLayer = layer.FeaturesLayer as SpatialFeatureLayer;
			if (featuresLayer == null) return null;
			if (!featuresLayer.AllGraphics.ContainsKey(part.Key)) return null;

			return featuresLayer.AllGraphics[part.Key] as SpatialFeatureGraphic;
		}

		public MultiLayer GetLayer(LayerKey layerKey)
		{
			string layerId = LayerHelper.GetLayerId(layerKey);
			return GetLayer(layerId);
		}

		public MultiLayer GetLayer(LayerKey layerKey, string attachedGeometryName)
		{
			// The attached geometry name is folded into the ID, so each attached geometry of one
			// layer key has its own multilayer.
			string layerId = LayerHelper.GetLayerId(layerKey, attachedGeometryName);
			return GetLayer(layerId);
		}

		public bool HasLayer(LayerKey layerKey)
		{
			string layerId = LayerHelper.GetLayerId(layerKey);
			return HasLayer(layerId);
		}

		public bool HasLayer(LayerKey layerKey, string attachedGeometryName)
		{
			string layerId = LayerHelper.GetLayerId(layerKey, attachedGeometryName);
			return HasLayer(layerId);
		}

		public bool HasLayer(string layerId)
		{
			return _objectLayers.Any(layer => layer.LayerId == layerId);
		}

		public void HideAllLabelLayers()
		{
			if (ObjectLayers == null)
			{
				return;
			}
			// Labels are switched only on layers whose features are visible; hidden layers keep
			// their current label state.
			foreach (MultiLayer ol in ObjectLayers.Where(layer => layer.FeaturesVisible))
			{
				ol.LabelsVisible = false;
			}
		}

		public void HideAllObjectLayers()
		{
			if (ObjectLayers == null)
			{
				return;
			}
			foreach (MultiLayer ol in ObjectLayers)
			{
				ol.FeaturesVisible = false;
			}
		}

		public void RemoveAllFilters()
		{
			// Only filters whose command can execute are removed, so layers without a filter are
			// left alone.
			foreach (MultiLayer ol in _objectLayers.Where(layer => layer.RemoveFilterCommand.CanExecute(null)))
			{
				ol.RemoveFilterCommand.Execute(null);
			}
		}

		public void RemoveMultiLayer(MultiLayer multiLayer)
		{
			if (multiLayer == null) throw new ArgumentNullException("multiLayer");

			// Detached before removal so a later failure event from this layer is not handled
			// again.
			multiLayer.FeaturesLayer.InitializationFailed -= OnLayerInitializationFailed;

			// Both layers are checked before removal, so a multilayer only partly on the map is
			// still removed cleanly.
			if (_mapLayers.Contains(multiLayer.FeaturesLayer))
			{
				_mapLayers.Remove(multiLayer.FeaturesLayer);
			}
			if (_mapLayers.Contains(multiLayer.LabelsLayer))
			{
				_mapLayers.Remove(multiLayer.LabelsLayer);
			}

			// The event handlers and cached totals are touched only when the multilayer was
			// actually in ObjectLayers.
			if (_objectLayers.Contains(multiLayer))
			{
				_objectLayers.Remove(multiLayer);
				multiLayer.PropertyChanged -= OnPropertyChanged;
				multiLayer.ZoomToFilterRequest -= OnZoomToFilterRequest;
				_totalVisible = null;
				_totalGraphics = null;
				RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalGraphics));
				RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalVisibleGraphics));
			}

			// Both IDs are removed when the features ID is listed, since they are normally added
			// together.
			if (EditEnabledLayers.Contains(multiLayer.FeaturesLayer.ID))
			{
				EditEnabledLayers.Remove(multiLayer.FeaturesLayer.ID);
				EditEnabledLayers.Remove(multiLayer.LabelsLayer.ID);
			}

			var parentLayer = multiLayer.FeaturesLayer as SpatialFeatureLayer;
			if (parentLayer != null)
			{
				// Removing a spatial feature layer also removes, recursively, every multilayer
				// whose features layer ID matches one of its attached geometry layers.
				foreach (var attachedLayer in parentLayer.AttachedGeometryLayers
					.Select(attachedLayer => _objectLayers.FirstOrDefault(l=>l.FeaturesLayer.ID==attachedLayer.ID))
					.Where(layer => layer != null))
				{
					RemoveMultiLayer(attachedLayer);
				}
			}
		}

		public void ShowAllLabelLayers()
		{
			if (ObjectLayers == null)
			{
				return;
			}
			foreach (MultiLayer ol in ObjectLayers.Where(layer => layer.FeaturesVisible))
			{
				ol.LabelsVisible = true;
			}
		}

		public void ShowAllObjectLayers()
		{
			if (ObjectLayers == null)
			{
				return;
			}
			foreach (MultiLayer ol in ObjectLayers)
			{
				ol.FeaturesVisible = true;
			}
		}

		public void ZoomToVisibleGraphics(MultiLayer multiLayer)
		{
			if (multiLayer == null) return;
			FilterableLayer featuresLayer = multiLayer.FeaturesLayer;
			// Nothing to frame when there is no layer or no visible graphic, so the map is left
			// where it is.
			if (featuresLayer == null || featuresLayer.VisibleGraphics==null || featuresLayer.VisibleGraphics.Count == 0 ) return;
			var extent = new Envelope();
			// Graphics without geometry are skipped; the rest are folded into one envelope by
			// union.
			extent = featuresLayer.VisibleGraphics
				.Where(graphic => graphic.Value.Geometry != null)
				.Aggregate(extent, (current, graphic) => current.Union(graphic.Value.Geometry.Extent));
			//zoom into some pad around our shape
			if (Math.Abs(extent.Width - (double) (0)) < double.Epsilon && Math.Abs(extent.Height - (double) (0)) < double.Epsilon)
			{
				// A zero-size extent, such as one point, becomes a 30-unit square around its
				// corner: a point at (100, 200) gives (85, 185) to (115, 215).
				extent = new Envelope(extent.XMin - 15, extent.YMin - 15, extent.XMin + 15, extent.YMin + 15);
			}
			// Grows the box by a factor of 1.01 so shapes do not touch the map edge.
			extent = extent.Expand(1.01);

			_map.ZoomTo(extent);
		}

		#region Helpers

		private void DisableSelectOnAllLayers()
		{
			if (ObjectLayers == null)
			{
				return;
			}
			// Like the label methods, selectability changes only on layers whose features are
			// visible.
			foreach (MultiLayer ol in ObjectLayers.Where(layer => layer.FeaturesVisible))
			{
				ol.EditEnabled = false;
			}
		}

		private void EnableSelectOnAllLayers()
		{
			if (ObjectLayers == null)
			{
				return;
			}
			foreach (MultiLayer ol in ObjectLayers.Where(layer => layer.FeaturesVisible))
			{
				ol.EditEnabled = true;
			}
		}

		private int GetPolygonLayerInsertIndex()
		{
			// Polygon layers sit directly above the basemaps. The new one goes after the last
			// polygon layer; with none, after the last basemap; with neither, at index 0. Labels
			// layers are skipped because they sit at the end.
			var lastPolygon = _mapLayers.OfType<FilterableLayer>()
				.LastOrDefault(l=>l.GeometryType==GeometryType.Polygon && !(l is LabelsLayer));

			if (lastPolygon == null)
			{
				var lastBasemap = _mapLayers.OfType<TiledMapServiceLayer>().LastOrDefault();
				if (lastBasemap == null) return 0;
				return _mapLayers.IndexOf(lastBasemap) + 1;
			}
			return _mapLayers.IndexOf(lastPolygon) + 1;
		}

		private int GetPolylineLayerInsertIndex()
		{
			var lastPolyline = _mapLayers.OfType<FilterableLayer>()
				.LastOrDefault(l=>l.GeometryType==GeometryType.Polyline && !(l is LabelsLayer));

			// -1 means no polyline layer exists yet, so the caller falls back to the polygon
			// position.
			if (lastPolyline == null) return -1;
			return _mapLayers.IndexOf(lastPolyline) + 1;
		}

		private int GetPointLayerInsertIndex()
		{
			var lastPoint = _mapLayers.OfType<FilterableLayer>()
				.LastOrDefault(l=>l.GeometryType==GeometryType.Point && !(l is LabelsLayer));

			if (lastPoint == null) return -1;
			return _mapLayers.IndexOf(lastPoint) + 1;
		}

		/// <summary>
		/// Keeps the map's drawing order basemaps, polygons, polylines, points. Example: map
		/// [basemap, polygon, polyline] and a first point layer: no point layer gives -1, the
		/// polyline is at 2, so the point goes in at 3, above it. Other geometry types keep -1.
		/// </summary>
		private int GetFeaturesLayerInsertIndex(GeometryType geometryType)
		{
			int insertIndex = -1;

			if (geometryType == GeometryType.Polygon)
			{
				insertIndex = GetPolygonLayerInsertIndex();
			}
			else if (geometryType == GeometryType.Polyline)
			{
				insertIndex = GetPolylineLayerInsertIndex();

				if (insertIndex == -1)
				{
					insertIndex = GetPolygonLayerInsertIndex();
				}
			}
			else if (geometryType == GeometryType.Point)
			{
				insertIndex = GetPointLayerInsertIndex();

				if (insertIndex == -1)
				{
					insertIndex = GetPolylineLayerInsertIndex();
					if (insertIndex == -1)
						insertIndex = GetPolygonLayerInsertIndex();
				}
			}

			return insertIndex;
		}

		private void InsertFeaturesLayer(LabeledLayer layer)
		{
			int insertIndex = GetFeaturesLayerInsertIndex(layer.GeometryType);
			_mapLayers.Insert(insertIndex, layer);
		}

		private void InsertLabelLayer(LabelsLayer labelGraphicsLayer)
		{
			// Labels layers are appended, so every label draws above all features layers.
			_mapLayers.Add(labelGraphicsLayer);
		}

		private void InsertMultiLayer(MultiLayer multiLayer)
		{
			InsertFeaturesLayer(multiLayer.FeaturesLayer);
			InsertLabelLayer(multiLayer.LabelsLayer);

			// ObjectLayers runs in the reverse order of the map: points first, then polylines,
			// then polygons. A multilayer of any other geometry type goes on the map but is not
			// put in this list.
			switch (multiLayer.FeaturesLayer.GeometryType)
			{
				case GeometryType.Point:
					_objectLayers.Insert(0, multiLayer);
					break;
				case GeometryType.Polyline:
					_objectLayers.Insert(GetInsertIndexForPolylineMultilayer(), multiLayer);
					break;
				case GeometryType.Polygon:
					_objectLayers.Insert(GetInsertIndexForPolygonMultilayer(), multiLayer);
					break;
			}
		}

		/// <summary>
		/// Returns the index of the first polygon, so a new polygon goes ahead of the existing
		/// ones. With no polygons it goes after the last polyline, else after the last point, else
		/// at 0.
		/// </summary>
		private int GetInsertIndexForPolygonMultilayer()
		{
			if (_objectLayers.Count == 0) return 0;

			MultiLayer lastPolygonLayer = _objectLayers.FirstOrDefault(l => l.FeaturesLayer.GeometryType == GeometryType.Polygon);

			if (lastPolygonLayer == null)
			{
				var lastPolylineLayer =
					_objectLayers.LastOrDefault(l => l.FeaturesLayer.GeometryType == GeometryType.Polyline);
				if (lastPolylineLayer == null)
				{
					var lastPointLayer = _objectLayers.LastOrDefault(l => l.FeaturesLayer.GeometryType == GeometryType.Point);
					if (lastPointLayer == null) return 0;
					return _objectLayers.IndexOf(lastPointLayer) + 1;
				}
				return _objectLayers.IndexOf(lastPolylineLayer) + 1;
			}

			return _objectLayers.IndexOf(lastPolygonLayer);
		}

		private int GetInsertIndexForPolylineMultilayer()
		{
			// Uses the first polyline's index so the new polyline heads the polyline group. With
			// no polylines it goes right after the last point, ahead of any polygons.
			MultiLayer lastPolylineLayer = _objectLayers.FirstOrDefault(l => l.FeaturesLayer.GeometryType == GeometryType.Polyline);

			if (lastPolylineLayer == null)
			{
				if (_objectLayers.Count == 0) return 0;
				//since there are other kinds of layers but not polygons or polylines, 
				//we want to be below the points layer, so insert at the end
				var lastPointLayer = _objectLayers.LastOrDefault(l => l.FeaturesLayer.GeometryType == GeometryType.Point);
				if (lastPointLayer == null) return 0;
				return _objectLayers.IndexOf(lastPointLayer) + 1;
			}

			return _objectLayers.IndexOf(lastPolylineLayer);
		}

		// This field is used by the lock mechanism, working with a dictionary so that we store the editability level that was set before lock was turned on
		private Dictionary<MultiLayer, bool> _preAddLockEditability;
		private readonly SELVEREN.Aspect.Projects.IProjectStorage _storage;

		private void LockLayers(bool editEnabled)
		{
			// Replaced on every lock so it holds only the edit states from before this lock;
			// AddMultiLayer adds late-arriving layers to it.
			_preAddLockEditability = new Dictionary<MultiLayer, bool>();

			foreach (MultiLayer layer in _objectLayers)
			{
				_preAddLockEditability.Add(layer, layer.EditEnabled);
				layer.EditEnabled = editEnabled;
				layer.Locked = true;
			}
		}

		private void OnBasemapLayerPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			TiledMapServiceLayer basemap=sender as TiledMapServiceLayer;

			// Only opacity changes are saved, formatted to three decimals: 0.75 is stored as
			// "0.750".
			if(basemap!=null && e.PropertyName.Equals(HelperMethods.GetPropertyName(()=>basemap.Opacity)))
			{
				_storage.SaveSetting(ReservedSettings.GetOpacitySettingId(basemap), basemap.Opacity, d => d.ToString("0.000"));
			}
		}

		private void OnCopyFilterRequest(object sender, EventArgs e)
		{
			var multiLayer = sender as MultiLayer;
			if (multiLayer == null) return;
			// Filter copying is offered only for spatial feature layers.
			if (!(multiLayer.FeaturesLayer is SpatialFeatureLayer)) return;

			LightboxMessage.ShowLightbox(
				Lightboxes.FilterCopier,
				FilterCopierViewModel.GetLightboxBundle(multiLayer, this, App.Kernel.Get<CatalogManager>()),
				LightboxHost.ProjectViewWindow);
		}

		private void OnLayerInitializationFailed(object sender, EventArgs e)
		{
			Layer layer = sender as Layer;
			if (layer == null) return;

			// The multilayer is found by comparing its LayerId with the failed layer's ID.
			MultiLayer multiLayer = GetLayer(layer.ID);
			if (multiLayer == null) return;
			
			RemoveMultiLayer(multiLayer);

			// The layer is removed even when no failure exception is available; logging happens
			// only when there is one.
			if (multiLayer.FeaturesLayer.InitializationFailure == null) return;
			ErrorLogger.Debug("Layer initialization failed. Exception to follow:");
			ErrorLogger.Error(multiLayer.FeaturesLayer.InitializationFailure.Message, multiLayer.FeaturesLayer.InitializationFailure);
		}

		private void OnMouseDown(object sender, GraphicMouseButtonEventArgs e)
		{
			// Clicks on any features or labels layer are forwarded as one manager-level event,
			// with the original sender kept.
			if (GraphicLeftClick != null)
				GraphicLeftClick(sender, e);
		}

		private void OnMultiLayerRightClick(object sender, GraphicMouseButtonEventArgs e)
		{
			if (GraphicRightClick != null)
				GraphicRightClick(sender, e);
		}

		private void OnObjectLayersCollectionChanged(object sender, NotifyCollectionChangedEventArgs notifyCollectionChangedEventArgs)
		{
			switch (notifyCollectionChangedEventArgs.Action)
			{
				// Only removals are handled; adds already place the layers on the map in
				// InsertMultiLayer.
				case NotifyCollectionChangedAction.Remove:
					foreach (MultiLayer oldMultilayer in notifyCollectionChangedEventArgs.OldItems)
					{
						_map.GetNativeMap().Layers.Remove(oldMultilayer.FeaturesLayer);
						_map.GetNativeMap().Layers.Remove(oldMultilayer.LabelsLayer);
					}
					break;
			}
		}

		private void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
		{
			MultiLayer multiLayer = sender as MultiLayer;
			if ("SelectedGraphics".Equals(e.PropertyName))
			{
				// The manager's selection mirrors the layer that raised the change.
				if (sender is MultiLayer)
				{
					// Keep track of the currently selected graphic
					SelectedGraphics = ((MultiLayer)sender).SelectedGraphics;
					//because in DeselectGraphic, we clear SelectedGraphics
					if (SelectedPartChanged != null && SelectedGraphics.Count == 0)
					{
						var selGraphics =
							ObjectLayers.Where(layer => layer.SelectedGraphics != null).SelectMany(
								layer => layer.SelectedGraphics).ToList();
						if (selGraphics.Count > 0)
						{
							SelectedGraphics = selGraphics;
							SelectedPartChanged(SelectedGraphics.FirstOrDefault());
						}
						else
						{
							SelectedPartChanged(null);
						}
					}
					else
					{
						SelectedPartChanged(SelectedGraphics.FirstOrDefault());
					}

				}
			}

			if ("EditEnabled".Equals(e.PropertyName))
			{
				// Returning here also skips the checks below and the closing total notifications.
				if (multiLayer == null) return;
				string layerId = multiLayer.FeaturesLayer.ID;
				string labelsLayerId = multiLayer.LabelsLayer.ID;

				bool isEditable = multiLayer.EditEnabled;

				// The two IDs are added or removed together, keyed on the features ID, so repeated
				// notifications do not create duplicates.
				if (isEditable && !EditEnabledLayers.Contains(layerId))
				{
					EditEnabledLayers.Add(layerId);
					EditEnabledLayers.Add(labelsLayerId);
				}
				else if (!isEditable && EditEnabledLayers.Contains(layerId))
				{
					EditEnabledLayers.Remove(layerId);
					EditEnabledLayers.Remove(labelsLayerId);
				}

				RaisePropertyChanged("AllLayersSelectable");
			}

			if (e.PropertyName.Equals("AllGraphics"))
			{
				// Clearing only the cache is enough; the notifications at the end make bindings
				// read the fresh sum.
				_totalGraphics = null;
			}
			if(e.PropertyName.Equals("VisibleGraphics"))
			{
				_totalVisible = null;
			}

			if ("FeaturesVisible".Equals(e.PropertyName))
			{
				_totalVisible = null;
				RaisePropertyChanged("AllLayersVisible");
			}

			if ("LabelsVisible".Equals(e.PropertyName))
			{
				RaisePropertyChanged("AllLabelsVisible");

				if (multiLayer == null) return;
				// Only edit-enabled layers keep their labels ID listed, and only while those
				// labels are visible.
				if (multiLayer.EditEnabled)
				{
					if (!multiLayer.LabelsVisible && EditEnabledLayers.Contains(multiLayer.LabelsLayer.ID))
						EditEnabledLayers.Remove(multiLayer.LabelsLayer.ID);
					else if (multiLayer.LabelsVisible && !EditEnabledLayers.Contains(multiLayer.LabelsLayer.ID))
						EditEnabledLayers.Add(multiLayer.LabelsLayer.ID);
				}
			}

			// Raised for every property change that gets this far, whether or not a total changed.
			RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalVisibleGraphics));
			RaisePropertyChanged(HelperMethods.GetPropertyName(() => TotalGraphics));
		}

		private void OnSelectedPartChanged(Graphic part)
		{
			// Works from SelectedGraphics, not the part argument. Symbol settings are offered only
			// when exactly one graphic is selected and it is an attached geometry graphic;
			// otherwise they are cleared.
			if(SelectedGraphics!=null && SelectedGraphics.Count==1 && SelectedGraphics[0] is AttachedGeometryGraphic)
			{
				SelectedSymbolSettings = new SymbolSettingsViewModel((AttachedGeometryGraphic)SelectedGraphics[0]);
			}
			else
			{
				SelectedSymbolSettings = null;
			}
		}

		private void OnZoomToFilterRequest(object sender, EventArgs e)
		{
			var multiLayer = sender as MultiLayer;
			ZoomToVisibleGraphics(multiLayer);
		}

		private void UnlockLayers()
		{
			foreach (MultiLayer layer in _objectLayers)
			{
				layer.Locked = false;
				// Layers added after the lock that were not recorded keep their current
				// EditEnabled value and are only unlocked.
				if (_preAddLockEditability.ContainsKey(layer) == true)
				{
					layer.EditEnabled = _preAddLockEditability[layer];
				}
			}
		}

		#endregion Helpers

		// Delegate for Selected Part event
		public delegate void SelectedPartEventHandler(Graphic part);
	}
}
