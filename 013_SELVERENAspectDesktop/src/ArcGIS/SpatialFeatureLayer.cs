using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Symbols;
using ESRI.ArcGIS.Client.Tasks;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.ArcGIS;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common;
using SELVEREN.Common.Logging;
using SELVEREN.Aspect.Desktop.Messages;
using System.Collections.Generic;
using Key = SELVEREN.Aspect.DataStorage.Key;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// A graphics layer that represents a single spatial layer comprising one polyline feature class.
    /// </summary>
    public class SpatialFeatureLayer : LabeledLayer
    {
        #region Fields

        /// <summary>
        /// Extra layers drawn from this layer's features; they follow its filter, additions,
        /// removals and label text.
        /// </summary>
        private readonly List<AttachedGeometryLayer> _attachedGeometryLayers = new List<AttachedGeometryLayer>();
        private readonly int _labelXOffset;
        private readonly int _labelYOffset;
        private readonly Symbol _symbol;
        private bool _preventSave;
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SpatialFeatureLayer" /> class.
        /// </summary>
        /// <param name="layerKey">The layer containing the features for this layer.</param>
        /// <param name="geometryType">Geometry type of the features in this layer.</param>
        /// <param name="storage">Storage layer containing the features in this layer.</param>
        /// <param name="symbol">The symbol.</param>
        /// <param name="labelXOffset"></param>
        /// <param name="labelYOffset"></param>
        public SpatialFeatureLayer(LayerKey layerKey, GeometryType geometryType, IProjectStorage storage, Symbol symbol, int labelXOffset, int labelYOffset)
            : base(layerKey, geometryType, storage)
        {
            if (symbol == null)
            {
                throw new ArgumentNullException("symbol");
            }

            _symbol = symbol;
            _labelXOffset = labelXOffset;
            _labelYOffset = labelYOffset;

            ID = LayerHelper.GetLayerId(LayerKey);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Overridden setter.  Saves the filter to the database
        /// </summary>
		public override IAttributeFilter Filter 
        {
			get
			{
				return base.Filter;
			}
			set
			{
				base.Filter = value;
                foreach (var attachedLayer in _attachedGeometryLayers)
                {
                    attachedLayer.Filter = value;
                }

                // The flag is set only while Load applies the saved filter, so reloading it does
                // not write it straight back.
                if (!_preventSave) //prevents the filter being saved when a project is first loaded
                {
                    // Only multi-filters are serialized; any other filter, or none, is saved as
                    // null.
                    Storage.SaveSetting(SavedFilterSettingName, Filter, attributeFilter =>
                    {
                        if (attributeFilter is AttributeMultiFilter)
                        {
                            var filter = (AttributeMultiFilter)attributeFilter;
                            return filter.SerializeToString();
                        }
                        return null;
                    });
                }
				OnPropertyChanged(HelperMethods.GetPropertyName(() => Filter));
			}
        }	
        /// <summary>
		/// Gets a value indicating whether this instance is loaded.
		/// </summary>
		/// <value><c>true</c> if this instance is loaded; otherwise, <c>false</c>.</value>
		public override bool IsLoaded
		{
			get
			{
                // The layer counts as loaded only when its labels and every attached layer are
                // loaded.
                if (base.IsLoaded)
                {
                    foreach (var item in _attachedGeometryLayers)
                    {
                        if (!item.IsLoaded)
                        {
                            return false;
                        }
                    }
                    return true;
                }

                return false;
			}
		}
        /// <summary>
        /// Gets the collection of layers attached to this layer that also reference this layer's features.  This collection is readonly.
        /// </summary>
        /// <value>The attached geometry layers.</value>
        public ReadOnlyCollection<AttachedGeometryLayer> AttachedGeometryLayers
        {
            get
            {
                // Wraps the live list, so later loads show through an existing wrapper.
                return new ReadOnlyCollection<AttachedGeometryLayer>(_attachedGeometryLayers);
            }
        }
        /// <summary>
		/// Gets the name of the filter setting in the database
		/// </summary>
		/// <value>The name of the saved filter setting.</value>
		public string SavedFilterSettingName
		{ 
			get
			{
			    LayerKey key = LayerKey;
			    // The setting name is the layer name, catalog id and "-F" joined, such as "Valve"
			    // with catalog 7 giving "Valve7-F".
			    return string.Concat(key.LayerName, LayerKey.CatalogId, "-F");
			}
		}  
        #endregion

        #region Methods

        /// <summary>
        /// Adds the specified graphic. Used when a new feature is to be added dynamically to the map.
        /// </summary>
        /// <param name="featureGraphic">The featureGraphic to add to the map.</param>
        public override void AddFeature(FeatureOwnedGraphic featureGraphic)
        {
            base.AddFeature(featureGraphic);

            //Add to each attached layer
            foreach (AttachedGeometryLayer attachedLayer in _attachedGeometryLayers)
            {
                attachedLayer.AddFeature(featureGraphic.SpatialFeature);
            }
        }

        public override void AddGraphic(FeatureOwnedGraphic featureGraphic)
        {
            // The handler is attached before the base add and detached in RemoveFeature; re-adding
            // a graphic subscribes it again.
            featureGraphic.MouseRightButtonUp += OnGraphicRightMouseUp;
            base.AddGraphic(featureGraphic);
        }

        /// <summary>
        /// Disables the attribute filter for the layer.
        /// </summary>
        public override void DisableFilter()
        {
            base.DisableFilter();

            foreach (AttachedGeometryLayer attachedLayer in _attachedGeometryLayers)
            {
                attachedLayer.DisableFilter();
            }
        }

        /// <summary>
        /// Enables a previously set filter.
        /// </summary>
        public override void EnableFilter()
        {
            base.EnableFilter();

            foreach (AttachedGeometryLayer attachedLayer in _attachedGeometryLayers)
            {
                attachedLayer.EnableFilter();
            }
        }

        public override MapPoint GetLabelPosition(SpatialFeature spatialFeature, FeatureLabel label)
        {
            MapPoint position = null;

            // A stored location wins; otherwise a position is computed from the geometry and
            // written back to storage so it stays fixed next time.
            if (label.Location != null)
            {
                position = label.Location.ToArcGISRuntime();
            }
            else if (spatialFeature.Geometry != null)
            {
                position = LabelGraphic.GetLabelPosition(spatialFeature.Geometry.ToArcGISRuntime());
                label.Location = position.ToMobileSdk();
                Storage.Modify(label);
            }

            return position;
        }

        /// <summary>
        /// Loads all the features in the layer from the project database.
        /// </summary>
        public override void Load()
        {
            base.Load();

            // Attached layers are rebuilt on every load; the old ones are dropped without being
            // unloaded.
            this._attachedGeometryLayers.Clear();

            // Only valve layers, excluding valve box layers, get a coverage polygon layer.
            if (LayerKey.LayerName.Contains("Valve") && !LayerKey.LayerName.Contains("Box"))
            {
                    AttachedGeometryLayer coverageAttachedLayer = new AttachedGeometryLayer(this, LayerKey, GeometryType.Polygon, Storage, "Coverage", _labelXOffset, _labelYOffset)
                    {
                        Filter = Filter
                    };

                    coverageAttachedLayer.Load();
                    _attachedGeometryLayers.Add(coverageAttachedLayer);
            }

            try
            {
                // A failing saved filter is logged and skipped so the layer still loads
                // unfiltered.
                string filter = Storage.GetSetting(SavedFilterSettingName, s => s);
                if (!String.IsNullOrEmpty(filter))
                {
                    // Setting Filter applies the filter to the base, labels and the attached
                    // layers just added.
                    _preventSave = true;
                    Filter = AttributeMultiFilter.Deserialize(filter, Storage);
                    _preventSave = false;

                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Error("Failed to load filter " + SavedFilterSettingName, ex);
            }
        }

        private static void OnGraphicRightMouseUp(object sender, MouseButtonEventArgs e)
		{
			Messenger.Default.Send((Graphic)sender, Notifications.GraphicRightClick);
		}

        /// <summary>
        /// Removes the feature with the specified key from the Graphics collection and VisibleGraphics 
        /// cache.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The removed graphic.</returns>
        public override Graphic RemoveFeature(Key key)
        {
            Graphic filteredGraphic = base.RemoveFeature(key);

            if (filteredGraphic != null)
            {
                filteredGraphic.MouseRightButtonUp -= OnGraphicRightMouseUp;
            }

            foreach (AttachedGeometryLayer attachedLayer in _attachedGeometryLayers)
            {
                attachedLayer.RemoveFeature(key);
            }

            return filteredGraphic;
        }

        /// <summary>
        /// Sets the label for the selected feature. The label is expected to have been added to the label feature class
        /// previously. This method does not work to add a new label to a feature.
        /// </summary>
        /// <param name="featureKey">The key of the feature to set the label for.</param>
        /// <param name="label">The label text.</param>
        public override void SetLabelText(Key featureKey, string label)
        {
            base.SetLabelText(featureKey, label);

            foreach (AttachedGeometryLayer attachedLayer in _attachedGeometryLayers)
            {
                attachedLayer.SetLabelText(featureKey, label);
            }
        }

        /// <summary>
        /// Gets a new instance of a class derived from <see cref="LabelsLayer" /> that
        /// contains and can display labels for features displayed by this layer.
        /// </summary>
        /// <returns>
        /// A new instance of a class derived from <see cref="LabelsLayer" /> that contains and can display labels 
        /// for features displayed by this layer.
        /// </returns>
        protected override LabelsLayer GetLabelsLayer()
        {
            return new LabelsLayer(this, Storage, _labelXOffset, _labelYOffset);
        }

        protected override FeatureOwnedGraphic GetNewGraphic(SpatialFeature spatialFeature)
        {
            // Features without geometry get no graphic and are left off the map.
            if (spatialFeature.Geometry == null)
            {
                return null;
            }

            var feature = new SpatialFeatureGraphic(spatialFeature, ID)
                            {
                                Geometry = Geometry.Clone(spatialFeature.Geometry.ToArcGISRuntime()),
                                Symbol = _symbol
                            };

            return feature;
        }
        #endregion
    }
}
