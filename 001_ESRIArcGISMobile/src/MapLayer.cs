using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// The abstract base class for all map layer implementations.
    /// </summary>
    /// <remarks>
    /// <para>
    /// A <c>MapLayer</c> is an abstract base class and the parent of all map layer
    /// implementations. It cannot be directly instantiated but provides a public
    /// interface through which applications can retrieve and set properties and events
    /// that are common to all map layer implementations.
    /// </para>
    /// <para>In addition to the <c>MapLayer</c> base class, there are implementations of a
    /// <c>MapLayer</c> for enterprise geodatabases, mobile geodatabases, shapefiles, and images.
    /// </para>
    /// </remarks>
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.MapLayerCollection">MapLayerCollection Class</seealso> 
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.LocalLayers.FeatureDataMapLayer">FeatureDataMapLayer Class</seealso> 
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.CatalogServices.CatalogMapLayer">ServiceMapLayer Class</seealso> 
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.LocalLayers.StandaloneTableMapLayer">StandaloneTableMapLayer Class</seealso> 
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.DataProducts.RasterData.RasterFileMapLayer">ImageMapLayer Class</seealso> 
    /// <seealso cref="T:ESRI.ArcGIS.Mobile.DataProducts.RasterData.TileMapLayer">TileMapLayer Class</seealso>
    /// <since>9.3.1</since>
    public abstract class MapLayer : IDisposable, INotifyPropertyChanged, ISpatialData2
    {
        #region Events

        /// <summary>
        /// Occurs when the property of the <paramref name="MapLayer"/> object is changed.
        /// </summary>
        /// <remarks>
        /// <para>
        /// Use the <c>PropertyChanged</c> event to add event handlers to the property of a
        /// layer implementation.
        /// </para>
        /// <para>To find properties that raise the <c>PropertyChanged</c> event,
        /// examine the properties on the <paramref name="MapLayer"/> object implementation.</para>
        /// </remarks>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Occurs when the features in a data <paramref name="MapLayer"/> are changed.
        /// </summary>
        /// <remarks>
        /// <para>
        /// Use the <c>DataChanged</c> event to add event handlers to a data layer itself.
        /// You can use the event to determine when the map display should be refreshed.
        /// </para>
        /// </remarks>
        public event EventHandler<DataChangedEventArgs> DataChanged;

        #endregion

        #region constructors

        /// <summary>
        /// Kept in a field so the delegate stays reachable for the layer's lifetime. A delegate
        /// handed to native code as a callback must not be garbage-collected while native code can
        /// still call it.
        /// </summary>
        private NativeMethods.DrawCallback _drawHandler;

        /// <summary>
        /// Initializes a new instance of the <c>MapLayer</c> class.
        /// </summary>
        /// <remarks>
        /// The constructor is protected; deriving classes have access, but the base class
        /// is abstract and cannot be directly instantiated.
        /// </remarks>
        protected MapLayer()
        {
            // Starts empty rather than null, so ToString returns a string by default.
            Name = String.Empty;
            SupportPartialRedraw = true;

            // Created once, so every native layer made for this instance calls back through the
            // same delegate.
            _drawHandler = OnDraw;
        }

        /// <summary>
        /// Initializes a new instance of the <c>MapLayer</c> class.
        /// </summary>
        /// <remarks>
        /// Assigns the <c>supportPartialRedraw</c> value provided.
        /// </remarks>
        protected MapLayer(bool supportPartialRedraw)
            : this()
        {
            // Runs after the parameterless constructor and replaces its default of true.
            SupportPartialRedraw = supportPartialRedraw;
        }

        #endregion

        /// <summary>
        /// The finalizer for MapLayer s.
        /// </summary>
        ~MapLayer()
        {
            // false tells Dispose not to touch managed members such as Map; only the native handle
            // is released.
            Dispose(false);
        }

        #region native handle

        private MapLayerHandle _nativeHandle = new MapLayerHandle();

        /// <summary>
        /// Gets or Sets the native <c>MapLayerHandle</c> .
        /// </summary>
        internal MapLayerHandle NativeHandle
        {
            get { return _nativeHandle; }
            set
            {
                // Assigning the current handle again must not close it.
                if (_nativeHandle == value)
                    return;

                // The previous native layer is released before being replaced.
                _nativeHandle.Close();

                _nativeHandle = value;

                // With an invalid handle nothing is pushed. The managed values are kept and sent
                // once a valid handle is assigned.
                if (_nativeHandle.IsInvalid)
                    return;

                // Pushes settings made before the layer was attached onto the new native layer, so
                // nothing set earlier is lost when a handle arrives.
                NativeMethods.SupportPartialRedraw(_nativeHandle, SupportPartialRedraw);
                NativeMethods.MapLayer_SetTransparency(_nativeHandle, Transparency);
                NativeMethods.MapLayer_SetVisibility(_nativeHandle, Visible);

                // Zero means unset. A nonzero managed value wins and is pushed to the new native
                // layer; otherwise the native default is read back into the field. The same rule
                // applies to the max scale below.
                if (_minScale != 0) NativeMethods.MapLayer_SetMinScale(_nativeHandle, ref _minScale);
                else _minScale = NativeMethods.MapLayer_GetMinScale(_nativeHandle);

                if (_maxScale != 0) NativeMethods.MapLayer_SetMaxScale(_nativeHandle, ref _maxScale);
                else _maxScale = NativeMethods.MapLayer_GetMaxScale(_nativeHandle);
            }
        }

        #endregion

        #region methods and properties

        /// <summary>
        /// Gets or sets the name of the <paramref name="MapLayer"/> for display in
        /// the table of contents or legend.
        /// </summary>
        /// <remarks>
        /// Use the <c>Name</c> property to get or set the name of this layer.
        /// For some layers, you define a name when you create the layer. For other
        /// layers, <c>Name</c> is taken from the data source, for example a table name
        /// or feature class name.
        /// </remarks>
        public string Name { get; set; }

        /// <summary>
        /// This method invoked before a layer change to another map happens.
        /// </summary>
        /// <param name="newMap">Another map.</param>
        protected virtual void OnMapChanging(IMap newMap)
        {
            // close existing handle
            NativeHandle.Close();

            // construct local layer only if we are attaching/moving to a new map.
            if (newMap == null)
                return;

            // construct local map layer
            NativeHandle = NativeMethods.ExternalMapLayer_Create(_drawHandler);
        }

        /// <summary>
        /// Native draw callback. It returns false without drawing while there is no spatial
        /// reference or map. Otherwise it draws into the offscreen image and writes it back with
        /// this layer's transparency.
        /// </summary>
        private bool OnDraw(IntPtr contextHandle)
        {
            if (SpatialReference == null) return false;
            if (Map == null) return false;

            using (MapImage mapImage = new MapImage(Map))
            {

                // Fetch the off screen image.
                mapImage.FetchOffscreenImage(true);

                // Draw on off screen image.
                Draw(mapImage.MapSurface);

                // Write it back.
                mapImage.ReplaceOffscreenImage(Transparency);
            }
            return true;
        }

        private void IntializeMap()
        {
            if (Map == null)
                return;

            // Re-enters on the map's UI thread, where InvokeRequired is false, so the validation
            // below always runs on that thread.
            if (Map.InvokeRequired)
            {
                Map.Invoke((System.Threading.ThreadStart)
                    delegate
                        {
                            IntializeMap();
                        }, new object[0]);
                return;
            }

            // Ensure the spatial reference is valid for the map
            ((IIMap)Map).InitializeAndValidate(this);
        }

        private IMap _map;

        /// <summary>
        /// Gets the Map that owns this map layer.
        /// </summary>
        public IMap Map
        {
            get
            {
                return _map;
            }
            internal set
            {
                if (_map == value)
                    return;

                // A layer belongs to at most one map. Moving it requires setting Map to null
                // first, and assigning the current map is a no-op.
                if (value != null && _map != null)
                {
                    throw new
                        InvalidOperationException(Resources.
                        InvalidOperationException_MapLayerAlreadyAttached);
                }

                // Runs before _map is assigned, so an override still sees the old map through Map.
                // TileMapLayer relies on this to unhook its events from the map it is leaving.
                OnMapChanging(value);

                _map = value;
            }
        }

        /// <summary>
        /// Gets the global value for wms transparency.
        /// </summary>
        private short Transparency
        {
            get
            {
                // Opacity inverted into a whole percentage. For example, 0.75 gives 25, 1 gives 0
                // and 0 gives 100.
                return Convert.ToInt16(100 - (Opacity * 100));
            }
        }

        private double _opacity = 1;

        /// <summary>
        /// Gets or Sets the <see cref="Opacity"/> for the <see cref="MapLayer.Opacity"/>.
        /// <c>Opacity</c> is the degree to which a basemap layer obscures layers beneath it, from 1.0
        /// (completely opaque) through 0 (completely transparent).
        /// </summary>
        /// <remarks>
        /// Use the <c>Opacity</c> property to make maps more visually useful and appealing
        /// by obscuring the symbology of layers below.
        /// </remarks>
        public virtual double Opacity
        {
            get { return _opacity; }
            set
            {
                // The equality check uses the value as given. Out-of-range values are then clamped
                // into 0..1, so 1.5 stores 1.
                if (_opacity == value)
                    return;

                value = Math.Max(0.0, value);
                value = Math.Min(1.0, value);

                _opacity = value;

                // Before a native layer exists, the value is only stored; the NativeHandle setter
                // pushes it later.
                if (!NativeHandle.IsInvalid)
                    NativeMethods.MapLayer_SetTransparency(NativeHandle, Transparency);
                OnPropertyChanged("Opacity");
            }
        }

        private bool _isVisible = true;

        /// <summary>
        /// Gets or sets a value indicating whether to draw the <paramref name="MapLayer"/>.
        /// </summary>
        /// <remarks>
        /// Use the <c>Visible</c> property to hide or show the feature layer
        /// while maintaining the position of the layer in the layer stacking order.
        /// </remarks>
        public virtual bool Visible
        {
            get
            {
                return _isVisible;
            }
            set
            {
                if (_isVisible == value)
                    return;

                _isVisible = value;

                if (!NativeHandle.IsInvalid)
                    NativeMethods.MapLayer_SetVisibility(NativeHandle, _isVisible);

                OnPropertyChanged("Visible");
            }
        }

        /// <summary>
        /// Zero means unset; on attach it is replaced by the native layer's default.
        /// </summary>
        private double _minScale;

        /// <summary>
        /// Gets or sets the <c>MinScale</c> defined for the <paramref name="MapLayer"/>.
        /// </summary>
        public double MinScale
        {
            get
            {
                return _minScale;
            }
            set
            {
                if (_minScale == value)
                    return;
                _minScale = value;
                // Passed by reference, so the native call can write a value back into the field.
                if (!_nativeHandle.IsInvalid)
                    NativeMethods.MapLayer_SetMinScale(_nativeHandle, ref _minScale);

                OnPropertyChanged("MinScale");
            }
        }

        private double _maxScale;

        /// <summary>
        /// Gets or sets the <c>MaxScale</c> defined for the <paramref name="MapLayer"/>.
        /// </summary>
        public double MaxScale
        {
            get
            {
                return _maxScale;
            }
            set
            {
                if (_maxScale == value)
                    return;
                _maxScale = value;
                if (!_nativeHandle.IsInvalid)
                    NativeMethods.MapLayer_SetMaxScale(_nativeHandle, ref _maxScale);

                OnPropertyChanged("MaxScale");
            }
        }

        /// <summary>
        /// Determine whether the <paramref name="MapLayer"/> should be displayed in <paramref name="scale"/>
        /// specified.
        /// </summary>
        /// <param name="scale">display scale.</param>
        /// <returns></returns>
        public virtual bool InScaleRange(double scale)
        {
            // The native layer decides using the scales pushed to it.
            return NativeMethods.MapLayer_InScaleRange(_nativeHandle, ref scale);
        }

        /// <summary>
        /// Gets or sets a value that determines whether the <paramref name="MapLayer"/>
        /// will update the image when you pan and zoom.
        /// </summary>
        /// <remarks>
        /// <para>
        /// <c>SupportPartialRedraw</c> is a boolean value. The default value of
        /// <c>SupportPartialRedraw</c> for map layers is <c>true</c>.
        /// When partial redraw is supported, zooming in to the map results in an immediate
        /// zoom as a fast estimate for map layers. After map layers are refreshed,
        /// the portion of the image that changed can be immediately redrawn.
        /// This functionality is ideally suited for slow drawing map layers
        /// as the user sees a constant refresh of the map as they interact.
        /// </para>
        /// <para>Setting <c>SupportPartialRedraw</c> to <c>false</c> causes the
        /// entire map layer to be redrawn when you pan or zoom the map.
        /// If the layer does not draw quickly, the map can lag behind a user's
        /// interactions, and the map will adjust only when the (potentially slow)
        /// drawing of the map is complete. This leads to a poor expereince when,
        /// for example, you zooming out several times resultingin the user zooming into
        /// another area of the map for several seconds before the map catches up.
        /// </para>
        /// <para>
        /// <c>SupportPartialRedraw</c> does not affect any map drawing not triggered by a
        /// Pan, ZoomIn, or ZoomOut operation. <c>SupportPartialRedraw</c> is <c>true</c>
        /// for the map layers by default.
        /// </para>
        /// </remarks>
        public bool SupportPartialRedraw { get; private set; }

        /// <summary>
        /// Raises the <see cref="ESRI.ArcGIS.Mobile.IMap.DataSynchronizationStarted"/> event.
        /// </summary>
        /// <remarks>Not intended to be called outside of MobileCore implementation.</remarks>
        protected void RaiseDataSynchronizationStarted()
        {
            if (Map == null)
                return;

            ((IIMap)Map).OnDataSynchronizationStarted();
        }

        /// <summary>
        /// Raises the <see cref="ESRI.ArcGIS.Mobile.IMap.DataSynchronizationFinished"/> event.
        /// </summary>
        /// <remarks>Not intended to be called outside of MobileCore implementation.</remarks>
        protected void RaiseDataSynchronizationFinished()
        {
            if (Map == null)
                return;

            ((IIMap)Map).OnDataSynchronizationFinished();
        }

        /// <summary>
        /// This method must be overriden to give the map layer a chance to draw itself.
        /// </summary>
        /// <param name="mapSurface">The map surface canvas to draw upon.</param>
        protected virtual void Draw(MapSurface mapSurface)
        {
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }

        #region IDisposable implementation

        /// <summary>
        /// Performs tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Repeat calls do nothing after the first.
            if (_disposed)
                return;

            // release native object
            NativeHandle.Close();

            // Detaching goes through the Map setter, so OnMapChanging runs while the old map is
            // still known.
            if (disposing)
            {
                // release managed resources
                Map = null;
            }

            _disposed = true;
        }

        /// <summary>
        /// Explicit implementation: callers must go through IDisposable, for example with a using
        /// block.
        /// </summary>
        void IDisposable.Dispose()
        {
            Dispose(true);
            // Cleanup has already run, so the finalizer is not needed.
            GC.SuppressFinalize(this);
        }

        private bool _disposed;

        #endregion

        #region Protected

        #region Events

        /// <summary>
        /// Raises the <see cref="DataChanged"/> event.
        /// </summary>
        /// <param name="args">A <see cref="DataChangedEventArgs"/> with
        /// values for the event and which layer aames from.</param>
        protected void OnDataChanged(DataChangedEventArgs args)
        {
            // With no handlers attached, nothing is raised.
            if (DataChanged == null)
                return;

            DataChanged(this, args);
        }

        /// <summary>
        /// Raises the <see cref="PropertyChanged"/> event.
        /// </summary>
        /// <param name="propertyName">Name of the property sending changed event.</param>
        protected void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged == null)
                return;

            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion

        #region Properties

        private SpatialReference _spatialReference;

        /// <summary>
        /// Gets or sets the spatial reference for the layer.
        /// </summary>
        public virtual SpatialReference SpatialReference
        {
            get { return _spatialReference; }
            protected set
            {
                // A change from null to null, or between equivalent references, raises no
                // PropertyChanged.
                if (value == null && _spatialReference == null)
                    return;
                if (value != null && _spatialReference != null && value.EquivalentTo(_spatialReference))
                    return;
                _spatialReference = value;
                OnPropertyChanged("SpatialReference");
            }
        }

        /// <summary>
        /// Gets the initial extent, used to zoom to the layer initially.
        /// </summary>
        public virtual Envelope InitialExtent
        {
            // By default a layer opens at its full extent.
            get { return FullExtent; }
        }

        Envelope IBoundable.Extent
        {
            get { return FullExtent; }
        }

        Envelope ISpatialData2.GetInitialExtent()
        {
            return InitialExtent;
        }

        Envelope ISpatialData2.GetMaximumExtent()
        {
            return FullExtent;
        }

        #endregion

        #endregion

        #region Abstract members

        /// <summary>
        /// Gets the full extent for the <paramref name="MapLayer"/>.
        /// </summary>
        /// <remarks>
        /// <para>
        /// The <c>FullExtent</c> property for layers defines the maximum geographic coverage
        /// of the map layer and is typically the bounding box that encompasses
        /// all the features on the MapLayer.
        /// </para>
        /// <para><c>FullExtent</c> applications do not
        /// typically use <c>FullExtent</c> to determine whether a layer contains
        /// any features inside the current extent. Additionally, the <c>FullExtent</c>
        /// for the service layer cannot be modified, because it
        /// is obtained from the service itself.
        /// </para>
        /// </remarks>
        public abstract ESRI.ArcGIS.Mobile.Geometries.Envelope FullExtent { get; }

        #endregion

        #endregion
    }
}
