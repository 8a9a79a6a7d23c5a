using System;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents a layer of information based on the contents of a cache built in one of three Mobile formats.
    /// </summary>
    public class MobileCacheMapLayer : MapLayer
    {
        private List<MobileCacheMapLayerDefinition> _layerInfos;

        /// <summary>
        /// Initializes a new instance of <see cref="MobileCacheMapLayer"/>.
        /// </summary>
        public MobileCacheMapLayer(MobileCache mobileCache)
        {
            // The cache must contain at least one feature source. It is opened here if closed,
            // before the schema name is read.
            if (mobileCache == null) throw new ArgumentNullException("mobileCache");
            if (mobileCache.FeatureSources.Count == 0) throw new ArgumentException(Resources.Mobilecachedoesntcontainanylayer);

            if (!mobileCache.IsOpen)
            {
                mobileCache.Open();
            }

            this.Name = mobileCache.Schema.ServerMapName;
            this.MobileCache = mobileCache;
            this.Visible = true;

            // hook up mobile cache events 
            this.MobileCache.Closing += OnMobileCacheClosing;
            this.MobileCache.DataChanged += OnFeatureSourceDataChanged;
            this.MobileCache.DataSynchronizationStarted += OnDataSynchronizationStarted;
            this.MobileCache.DataSynchronizationFinished += OnDataSynchronizationFinished;
        }


        #region MapLayer Members

        #region private implementation

        private void OnFeatureSourceDataChanged(object sender, DataChangedEventArgs e)
        {
            MobileCache mobileCache = sender as MobileCache;
            // Events from any other cache are ignored.
            if (mobileCache != this.MobileCache) return; // not my MobileCache

            if (this.NativeHandle.IsInvalid)
            {
                return;
            }

            // DataChanged is raised only when the changed extent touches this layer.
            if (NativeMethods.MapLayer_Intersects(this.NativeHandle, e.Extent))
            {
                OnDataChanged(e);
            }
        }

        private void OnMobileCacheClosing(object sender, EventArgs e)
        {
            MobileCache mobileCache = sender as MobileCache;
            if (mobileCache != this.MobileCache) return; // not my MobileCache

            // Events are detached before MobileCache is cleared, because
            // DetachFromMobileCacheEvents does nothing once MobileCache is null.
            DetachFromMobileCacheEvents();
            this.MobileCache = null;

            if (this.Map != null)
            {
                // A closed cache cannot feed the layer, so the layer removes itself from its map.
                this.Map.MapLayers.Remove(this);
            }
        }

        private void OnDataSynchronizationFinished(object sender, EventArgs e)
        {
            RaiseDataSynchronizationFinished();
        }

        private void OnDataSynchronizationStarted(object sender, EventArgs e)
        {
            RaiseDataSynchronizationStarted();
        }

        private void DetachFromMobileCacheEvents()
        {
            if (this.MobileCache == null) return;
            this.MobileCache.Closing -= OnMobileCacheClosing;
            this.MobileCache.DataChanged -= OnFeatureSourceDataChanged;
            this.MobileCache.DataSynchronizationStarted -= OnDataSynchronizationStarted;
            this.MobileCache.DataSynchronizationFinished -= OnDataSynchronizationFinished;
        }
        #endregion

        /// <summary>
        /// Gets the mobile cache that is the data source of the layer.
        /// </summary>
        public MobileCache MobileCache { get; private set; }

        /// <summary>
        /// Gets the full extent of the layer.
        /// </summary>
        public override Envelope FullExtent
        {
            get
            {
                if (this.MobileCache == null)
                {
                    return null;
                }
                return this.MobileCache.Schema.FullExtent;
            }
        }

        /// <summary>
        /// Gets the recommended initial extent of the layer.
        /// </summary>
        public override Envelope InitialExtent
        {
            get
            {
                if (this.MobileCache == null)
                {
                    return null;
                }
                return this.MobileCache.Schema.InitialExtent;
            }
        }

        /// <summary>
        /// Called when a map layer needs to update its native handle according to the current state.
        /// </summary>
        /// <param name="map">The new map that will contain this layer.</param>
        protected override void OnMapChanging(IMap map)
        {
            // clears layer definition information
            if (!this.NativeHandle.IsInvalid)
            {
                if (this._layerInfos != null)
                {
                    foreach (MobileCacheMapLayerDefinition info in this._layerInfos)
                    {
                        info.Dispose();
                    }
                }
                this._layerInfos = null;

                this.NativeHandle.Close();
            }

            // When removed from a map, the layer keeps a closed handle. A new native group layer
            // is created only when added to a map.
            if (map == null)
            {
                return;
            }

            // MobileCache must still be set here. After the cache has closed, adding the layer to
            // a map fails.
            this.NativeHandle = NativeMethods.GroupMapLayer_CreateFromMobileCache(this.MobileCache.NativeHandle);
        }

        /// <summary>
        /// Releases the resources used by the layer.
        /// </summary>
        /// <param name="disposing">
        /// true to release both managed and unmanaged resources; false to release only unmanaged resources.
        /// </param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    // unregister events 
                    DetachFromMobileCacheEvents();

                    // cache does not belong to layer, so just release the reference to it.
                    this.MobileCache = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Gets the spatial reference of the layer.
        /// </summary>
        public override SpatialReference SpatialReference
        {
            get { return this.MobileCache.Schema.SpatialReference; }
        }

        /// <summary>
        /// Gets the associated MobileCacheMapLayerDefinition objects in the collection.
        /// </summary>
        /// <remarks>
        /// This property is only available when the layer is on the map. For example, call the Map.MapLayers.Add method first.
        /// </remarks>
        public IList<MobileCacheMapLayerDefinition> LayerDefinitions
        {
            get
            {
                if (NativeHandle.IsInvalid || NativeHandle.IsClosed)
                {
                    return null;
                }

                // Definitions are built once per handle from the native sub-layer count. Null is
                // returned while the layer is off a map.
                if (this._layerInfos != null) return this._layerInfos;

                int count = NativeMethods.GroupMapLayer_GetMapLayerCount(this.NativeHandle);
                this._layerInfos = new List<MobileCacheMapLayerDefinition>(count);

                for (int index = 0; index < count; index++)
                {
                    this._layerInfos.Add(new MobileCacheMapLayerDefinition(this, index));
                }

                return this._layerInfos;
            }
        }

        #endregion

    }

    /// <summary>
    /// Provides information about changed features.
    /// </summary>
    public class FeaturesChangedEventArgs : EventArgs
    {
        #region Constructors

        /// <summary>
        /// Initializes a new instance of the FeaturesChangedEventArgs.
        /// </summary>
        /// <param name="featureSource">the source feature source</param>
        /// <param name="type">the type of changing</param>
        /// <param name="fids">the assoicated feature ids</param>
        public FeaturesChangedEventArgs(FeatureSource featureSource, FeaturesChangedType type, IList<int> fids)
        {
            this.FeatureSource = featureSource;
            this.FeaturesChangedType = type;

            // The list is stored as given, not copied, and may be null.
            this.Fids = fids;
        }

        /// <summary>
        /// Initializes a new instance of the FeaturesChangedEventArgs and a new Value should be provided.
        /// </summary>
        /// <param name="featureSource">the source feature source</param>
        /// <param name="type">the type of changing</param>
        /// <param name="fids">the assoicated feature ids</param>
        public FeaturesChangedEventArgs(FeatureSource featureSource, FeaturesChangedType type, IList<int> fids, IList<int> newFids)
            : this(featureSource, type, fids)
        {
            this.NewFids = newFids;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the source feature source.
        /// </summary>
        public FeatureSource FeatureSource { get; private set; }

        /// <summary>
        /// Gets the type of changing.
        /// </summary>
        public FeaturesChangedType FeaturesChangedType { get; private set; }

        /// <summary>
        /// Gets the assoicated feature ids.
        /// </summary>
        public IList<int> Fids { get; private set; }

        /// <summary>
        /// Gets the new feature ids.
        /// </summary>
        public IList<int> NewFids { get; private set; }

        #endregion

    }
}
