using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using ESRI.ArcGIS.Client.Tasks;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using Key = SELVEREN.Aspect.DataStorage.Key;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    /// <summary>
    /// A layer containing graphic features for the purpose of spatial tasking that has an accompanying 
    /// <see cref="LabelsLayer"/> containing label features attached to the features in the primary layer.
    /// </summary>
    public abstract class LabeledLayer : FilterableLayer
    {
        #region Abstract Methods

        /// <summary>
        /// Gets the position on the map where the label should be placed.
        /// </summary>
        /// <param name="spatialFeature">The feature to which the label is attached.</param>
        /// <param name="label">The feature label.</param>
        /// <returns>The position on the map where the label should be placed.</returns>
        public abstract MapPoint GetLabelPosition(SpatialFeature spatialFeature, FeatureLabel label);

        /// <summary>
        /// Gets a new instance of a class derived from <see cref="LabelsLayer"/> that
        /// contains and can display labels for features displayed by this layer.
        /// </summary>
        /// <returns>
        /// A new instance of a class derived from <see cref="LabelsLayer"/> that contains and can display labels 
        /// for features displayed by this layer.
        /// </returns>
        protected abstract LabelsLayer GetLabelsLayer();

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="LabeledLayer"/> class.
        /// </summary>
        /// <param name="layerKey">The layer containing the features for this layer.</param>
        /// <param name="geometryType">Geometry type of the features in this layer.</param>
        /// <param name="storage">Storage layer containing the features in this layer.</param>
        protected LabeledLayer(LayerKey layerKey, GeometryType geometryType, IProjectStorage storage)
            : base(layerKey, geometryType, storage)
        {
        }

        #endregion

        #region Properties

		/// <summary>
		/// When overridden in a derived class, gets or sets the attribute filter.
		/// </summary>
		/// <value>The <see cref="IAttributeFilter"/>.</value>
		public override IAttributeFilter Filter
		{
			get
			{
				return base.Filter;
			}
			set
			{
				// The labels layer follows the same filter so labels of hidden features are hidden
				// too.
				base.Filter = value;
				if (LabelsLayer != null)
				{
					LabelsLayer.Filter = value;
				}
			}
		}

		/// <summary>
		/// When overridden in a derived class, enables any active attribute filter.
		/// </summary>
		public override void EnableFilter()
		{
			base.EnableFilter();
			if (LabelsLayer != null)
			{
				LabelsLayer.EnableFilter();
			}
		}


		/// <summary>
		/// When overridden in a derived class, disables any active attribute filter.
		/// </summary>
		public override void DisableFilter()
		{
			base.DisableFilter();
			if (LabelsLayer != null)
			{
				LabelsLayer.DisableFilter();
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
		        // Reads LabelsLayer without a null check; before Load assigns it this getter
		        // throws.
		        return base.IsLoaded && LabelsLayer.IsLoaded;
	        }
        }
        public Envelope CombinedExtent
        {
            get 
            {
                // Without the layer's own extent no combined extent is given, even if labels have
                // one.
                if (FullExtent == null)
                {
                    return FullExtent;
                }

                Envelope combinedExtent = FullExtent;
                if (LabelsLayer != null && LabelsLayer.FullExtent != null)
                {
                    combinedExtent = combinedExtent.Union(LabelsLayer.FullExtent);
                }
                return combinedExtent;
            }
        }

        /// <summary>
        /// Gets the layer that is responsible for showing the object labels.
        /// </summary>
        /// <value>The labels layer.</value>
        public LabelsLayer LabelsLayer
        {
            get; private set;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Adds the feature with the specified key to the map. Used when a new feature is to be added dynamically 
        /// to the map.
        /// </summary>
        /// <param name="featureKey">The key of the feature to show.</param>
        public virtual void AddFeature(Key featureKey)
        {
            // GetNewGraphic may return null here; such features are skipped, as in the
            // SpatialFeature overload.
            SpatialFeature feature = this.Storage.GetFeature(featureKey);
            FeatureOwnedGraphic featureGraphic = this.GetNewGraphic(feature);
            if (featureGraphic == null)
            {
                return;
            }

            AddFeature(featureGraphic);
        }

        /// <summary>
        /// Adds the specified graphic. Used when a new feature is to be added dynamically to the map.
        /// </summary>
        /// <param name="featureGraphic">The featureGraphic to add to the map.</param>
        public virtual void AddFeature(FeatureOwnedGraphic featureGraphic)
        {
            base.AddGraphic(featureGraphic);

            // Let the label layer know about the feature.
            this.LabelsLayer.AddFeature(featureGraphic.SpatialFeature);
        }

        /// <summary>
        /// Adds the specified feature to the map if a graphic can be created for it.
        /// </summary>
        /// <param name="feature">The feature to add to the map.</param>
        public void AddFeature(SpatialFeature feature)
        {
            FeatureOwnedGraphic featureGraphic = this.GetNewGraphic(feature);
            if (featureGraphic == null)
            {
                return;
            }

            AddFeature(featureGraphic);
        }

        /// <summary>
        /// Sets the label for the selected feature. The label is expected to have been added to the label feature class
        /// previously. This method does not work to add a new label to a feature.
        /// </summary>
        /// <param name="featureKey">The key of the feature to set the label for.</param>
        /// <param name="label">The label text.</param>
        public virtual void SetLabelText(Key featureKey, string label)
        {
            LabelGraphic labelFeatureGraphic = this.LabelsLayer.FindGraphic(featureKey);
            if (labelFeatureGraphic != null)
            {
                // Both the displayed symbol text and the stored label object are updated so the
                // map and later saves agree.
                labelFeatureGraphic.Symbol.Text = label;
                labelFeatureGraphic.FeatureLabel.Text = label;
            }
        }

        /// <summary>
        /// Loads the features from the data-source into the graphics layer.
        /// </summary>
        public override void Load()
        {
            // The labels layer is created before base.Load because IsLoaded and the Filter
            // override read it.
            this.LabelsLayer = this.GetLabelsLayer();

            base.Load();

            // The filter is copied before the labels load so labels are filtered from the start.
            this.LabelsLayer.Filter = this.Filter;
            this.LabelsLayer.Load();
        }

        /// <summary>
        /// Removes the feature with the specified key from the Graphics collection and VisibleGraphics 
        /// cache.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <returns>The removed graphic.</returns>
        public override Graphic RemoveFeature(Key key)
        {
            Graphic graphic = base.RemoveFeature(key);

            if (LabelsLayer != null)
            {
                LabelsLayer.RemoveFeature(key);
            }

            return graphic;
        }
        #endregion
    }
}
