/*
 * Keeps a map layer's feature graphics in two keyed caches: AllGraphics holds every graphic built
 * for the layer's features, and VisibleGraphics holds the ones the current attribute filter
 * admits. Load reads the features from project storage, builds graphics through the subclass's
 * GetNewGraphic and fills both caches. Setting Filter, EnableFilter and DisableFilter rebuild
 * VisibleGraphics from those caches and replace the drawn Graphics collection with a new one.
 * Changes to either cache are re-raised as property changes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Tasks;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using Key = SELVEREN.Aspect.DataStorage.Key;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// A layer containing graphic features that allows filtering by attributes
    /// </summary>
    public abstract class FilterableLayer: GraphicsLayer, IFilterableLayer
    {
        #region Abstract Members

        /// <summary>
        /// Returns null for a feature that cannot be drawn; Load and the private EnableFilter skip
        /// such features instead of caching a null.
        /// </summary>
        protected abstract FeatureOwnedGraphic GetNewGraphic(SpatialFeature spatialFeature);

        #endregion

        #region Fields

        /// <summary>
        /// May be null, which every filter check here treats as admitting every feature.
        /// </summary>
        private IAttributeFilter _filter;
        /// <summary>
        /// Keyed by the feature's key; entries stay here when a filter hides them, so removing the
        /// filter needs no storage reads.
        /// </summary>
        private readonly ObservableDictionary<Key, FeatureOwnedGraphic> _allGraphics = new ObservableDictionary<Key, FeatureOwnedGraphic>();
        private readonly ObservableDictionary<Key, FeatureOwnedGraphic> _visibleGraphics = new ObservableDictionary<Key, FeatureOwnedGraphic>();

        #endregion

        #region Contructors

        /// <summary>
        /// Initializes a new instance of the <see cref="FilterableLayer"/> class.
        /// </summary>
        /// <param name="layerKey">The layer containing the features for this layer.</param>
        /// <param name="geometryType">Geometry type of the features in this layer.</param>
        /// <param name="storage">The project containing the features in this layer.</param>
        protected FilterableLayer(LayerKey layerKey, GeometryType geometryType, IProjectStorage storage)
        {
            // Storage is checked first because Load and EnableFilter read features from it without
            // null checks of their own.
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }

            LayerKey = layerKey;
            GeometryType = geometryType;
            Storage = storage;

            Graphics = new GraphicCollection();

            IsInitialized = true;

            _allGraphics.CollectionChanged += OnAllGraphicsCollectionChanged;
            _visibleGraphics.CollectionChanged += OnVisibleGraphicsCollectionChanged;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the graphic cache containing all of the layer's graphics.
        /// </summary>
        /// <value>The graphic cache.</value>
        public ObservableDictionary<Key, FeatureOwnedGraphic> AllGraphics
        {
            get { return _allGraphics; }
        }

        /// <summary>
        /// Gets the geometry type.
        /// </summary>
        /// <value>The geometry type.</value>
        public GeometryType GeometryType
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the layer key.
        /// </summary>
        /// <value>The layer key.</value>
        public LayerKey LayerKey
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the name of the layer.
        /// </summary>
        /// <value>The layer name.</value>
        public virtual string LayerName
        {
            get { return LayerKey.LayerName; }
        }

		/// <summary>
		/// Gets all features currently loaded into memory.
		/// </summary>
		/// <value>The graphic cache.</value>
		public ObservableDictionary<Key, FeatureOwnedGraphic> VisibleGraphics
		{
            get { return _visibleGraphics; }
		}

        /// <summary>
        /// Gets the project storage.
        /// </summary>
        /// <value>The project storage.</value>
        protected internal IProjectStorage Storage
        {
            get;
            private set;
        }

        #endregion

        #region IFilterableLayer Members

		public virtual IAttributeFilter Filter
		{
			get { return _filter; }
			set
			{
				_filter = value;
				// Before the layer is loaded the filter is only stored and no notification is
				// raised; Load applies it later.
				if (IsLoaded)
				{
					if (_filter == null)
					{
						RemoveFilter();
					}
					else
					{
						try
						{
							// Asks the filter for every matching key in this layer and rebuilds
							// the visible set from them; keys absent from the caches are read from
							// storage.
							EnableFilter(_filter.GetMatchingObjectKeys(LayerKey));
						}
						catch (Exception ex)
						{
							// A failing filter is dropped rather than left half-applied, so the
							// layer falls back to showing every cached graphic.
							ErrorLogger.Error("Failed to enable filter", ex);
							_filter = null;
							RemoveFilter();
						}
					}

					OnPropertyChanged(HelperMethods.GetPropertyName(() => Filter));
				}
			}
		}
		public virtual bool IsLoaded { get; private set; }
		public virtual void AddGraphic(FeatureOwnedGraphic featureGraphic)
		{
			if (featureGraphic == null)
			{
				throw new ArgumentNullException("featureGraphic");
			}

			// A repeated key replaces the cached graphic; for a key already visible,
			// VisibleGraphics and Graphics are left as they are.
			Key key = featureGraphic.SpatialFeature.Key;
			if (!AllGraphics.ContainsKey(key))
			{
				AllGraphics.Add(key, featureGraphic);
			}
			else
			{
				AllGraphics[key] = featureGraphic;
			}

			// With no filter every key passes; otherwise the filter's own per-key test decides,
			// without fetching the full list of matching keys.
			if (IsObjectIncludedByFilter(key))
			{
				if (!VisibleGraphics.ContainsKey(key))
				{
					VisibleGraphics.Add(key, featureGraphic);
					OnPropertyChanged(HelperMethods.GetPropertyName(() => VisibleGraphics));
					Graphics.Add(featureGraphic);
				}
			}
		}
		public virtual void DisableFilter()
		{
			RemoveFilter();
		}
		public virtual void EnableFilter()
		{
			// With no filter set this does nothing; it does not fall back to showing all graphics.
			if (_filter != null)
			{
				IList<Key> filteredKeys = _filter.GetMatchingObjectKeys(LayerKey);
				EnableFilter(filteredKeys);
			}
		}
		public virtual void Load()
		{
			// Both caches are emptied first, so a second Load rebuilds from storage instead of
			// merging with graphics from the previous load.
			AllGraphics.Clear();
			VisibleGraphics.Clear();

			// The matching keys are fetched once, before the loop; null means no filter. Example:
			// features A, B and C with a filter matching only B leave three graphics in
			// AllGraphics and only B in VisibleGraphics and Graphics.
			IList<Key> filteredKeys = null;
			if (Filter != null)
			{
				filteredKeys = Filter.GetMatchingObjectKeys(LayerKey);
			}

			IList<SpatialFeature> allFeatures = Storage.GetFeatureListByType(LayerKey);
			GraphicCollection visibleGraphics = new GraphicCollection();
			if (allFeatures != null)
			{
				foreach (SpatialFeature feature in allFeatures)
				{
					FeatureOwnedGraphic graphic = GetNewGraphic(feature);
					if (graphic != null)
					{
						AllGraphics.Add(feature.Key, graphic);
						if (filteredKeys == null || filteredKeys.Contains(feature.Key))
						{
							visibleGraphics.Add(graphic);
							VisibleGraphics.Add(feature.Key, graphic);
							OnPropertyChanged(HelperMethods.GetPropertyName(() => VisibleGraphics));
						}
					}
				}
			}

			// The drawn collection is replaced in one step after the loop, and IsLoaded is set
			// only afterwards, so later Filter changes take effect at once.
			Graphics = visibleGraphics;
			IsLoaded = true;
		}
		public virtual Graphic RemoveFeature(Key key)
		{
			// Returns null when the key was never cached; otherwise the graphic leaves the drawn
			// collection and both caches.
			if (AllGraphics.ContainsKey(key))
			{
				Graphic graphic = AllGraphics[key];
				if (Graphics.Contains(graphic))
				{
					Graphics.Remove(graphic);
				}
				AllGraphics.Remove(key);
				VisibleGraphics.Remove(key);
				OnPropertyChanged(HelperMethods.GetPropertyName(() =>VisibleGraphics));
				return graphic;
			}
			return null;
		}
    	public Graphic RemoveFeature(FeatureOwnedGraphic graphic)
		{
			if (graphic == null)
			{
				throw new ArgumentNullException("graphic");
			}

    		return RemoveFeature(graphic.SpatialFeature.Key);
		}
    	/// <summary>
    	/// Only the drawn collection changes; the caches keep the graphic, so the next filter
    	/// change or RemoveFilter draws it again.
    	/// </summary>
    	public void RemoveGraphic(Graphic graphic)
    	{
    		if (Graphics.Contains(graphic))
    		{
    			Graphics.Remove(graphic);
    		}
    	}

        #endregion

        #region Other Methods

        protected FeatureOwnedGraphic FindOrCreateGraphic(SpatialFeature spatialFeature)
        {
            // A newly created graphic is returned without being added to AllGraphics, and is null
            // when GetNewGraphic returns null.
            return AllGraphics.ContainsKey(spatialFeature.Key) ?
                AllGraphics[spatialFeature.Key] :
                GetNewGraphic(spatialFeature);
        }

        private void EnableFilter(IEnumerable<Key> filteredKeys)
        {
            GraphicCollection visibleGraphics = new GraphicCollection();
            VisibleGraphics.Clear();
            OnPropertyChanged(HelperMethods.GetPropertyName(() => VisibleGraphics));

            foreach (Key key in filteredKeys)
            {
                FeatureOwnedGraphic graphic = null;
                // A matching key not yet cached is read from storage and cached, so a filter can
                // bring in features Load never built; keys with no stored feature or no graphic
                // are skipped.
                if (!AllGraphics.ContainsKey(key))
                {
                    SpatialFeature feature = Storage.GetFeature(key);
                    if (feature != null)
                    {
                        graphic = GetNewGraphic(feature);
                        if (graphic != null)
                        {
                            AllGraphics.Add(key, graphic);
                        }
                    }
                }
                else
                {
                    graphic = AllGraphics[key];
                }

                if (graphic != null)
                {
                    VisibleGraphics.Add(key, graphic);
                    OnPropertyChanged(HelperMethods.GetPropertyName(() => VisibleGraphics));
                    visibleGraphics.Add(graphic);
                }
            }

            Graphics = visibleGraphics;
        }
        private bool IsObjectIncludedByFilter(Key key)
        {
            return Filter == null || Filter.IsObjectIncluded(key);
        }
		/// <summary>
		/// Lets bindings to AllGraphics refresh on every add, replace, remove or clear of the
		/// cache.
		/// </summary>
		private void OnAllGraphicsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			OnPropertyChanged(HelperMethods.GetPropertyName(() => AllGraphics));
		}
        private void OnVisibleGraphicsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            OnPropertyChanged(HelperMethods.GetPropertyName(() => VisibleGraphics));
        }

        /// <summary>Removes the current filter from the layer features.</summary>
		private void RemoveFilter()
		{
			GraphicCollection visibleGraphics = new GraphicCollection();
			VisibleGraphics.Clear();
			foreach (KeyValuePair<Key, FeatureOwnedGraphic> feature in AllGraphics)
			{
				VisibleGraphics.Add(feature.Key, feature.Value);
				visibleGraphics.Add(feature.Value);
			}
			OnPropertyChanged(HelperMethods.GetPropertyName(() => VisibleGraphics));
			Graphics = visibleGraphics;
		}
        #endregion
    }
}
