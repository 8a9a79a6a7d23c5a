using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Globalization;
using System.Windows.Forms;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Properties;
using System.Threading;
using ESRI.ArcGIS.Mobile.Sketch;
using CoreColor = ESRI.ArcGIS.Mobile.NativeMethods.CoreColor;
using Point = System.Drawing.Point;


namespace ESRI.ArcGIS.Mobile.WinForms
{
    /// <summary>
    /// Displays a map according to a <see cref="MapLayer"/> and additional layers specified.
    /// </summary>
    /// <example>
    ///     <para> The following example creates and configures a mapcontrol <c>MyMap</c>.</para>
    ///     <code source="..\..\..\..\..\..\CodeExamples\WinForms_Examples\Map_Class_Example.cs" />
    ///     <code source="..\..\..\..\..\..\CodeExamples\WinForms_Examples\Map_Class_Example.vb" />
    /// </example>
    [DesignerCategory("code")]
    public class Map : Control, IIMap, IMap, IMapEvents, IMapWinFormsEvents
    {
        #region Private instance fields
        /// <summary>
        /// Indicates whether the Map should use the built in navigation functionality.
        /// </summary>
        /// <remarks>Using the built-in navigation causes the <see cref="MapAction"/> property to be ignored.</remarks>
        private bool _useBuiltInNavigation = true;

        /// <summary>
        /// Indicates whether Refresh on data layer is enabled.
        /// </summary>
        private bool _flashRefreshSave;

        /// <summary>
        /// Built-in Navigation Map action maintained only when this map does not have not have a user defined map action.
        /// </summary>
        private MapAction _builtInMapAction = new PanMapAction();

        /// <summary>
        /// Indicates whether we should use threads to draw layers or do it sequentially.
        /// </summary>
        private bool _useThreadedDrawing = true;

        /// <summary>
        /// Shows geometries in flash; its FlashingStarted and FlashingStopped handlers save and
        /// restore RefreshOnDataChange. Disposed and set to null in Dispose.
        /// </summary>
        private GeometryFlasher _geometryFlasher;
        /// <summary>
        /// Counts nested synchronization start calls, so DataSynchronizationStarted fires only on 0
        /// to 1 and DataSynchronizationFinished only on 1 to 0. Changed through Interlocked because
        /// the calls may arrive off the UI thread.
        /// </summary>
        private int _synchronizationRefCount;
        /// <summary>
        /// Nesting depth of DisableDrawing calls. Drawing in the native map is switched off only on
        /// 0 to 1 and back on only on 1 to 0. Reset to zero when the handle is destroyed and on
        /// dispose.
        /// </summary>
        private int _drawingDisableCounter;
        /// <summary>
        /// These callback delegates are kept in fields so the garbage collector does not collect
        /// them while native code still holds a pointer to them. They are created once, in the
        /// constructor, and passed to Map_Create.
        /// </summary>
        private NativeMethods.MapRenderProgressCallback _renderProgressHandler;
        private NativeMethods.MapRenderingGraphicLayersCallback _graphicRenderingHandler;
        private SpatialReference _spatialReference;
        private bool _isValid;
        private MapAction _mapAction;
        /// <summary>
        /// Set to 1 once native teardown has finished; later Dispose calls only pass through to the
        /// base class.
        /// </summary>
        private int _disposed;
        private Envelope _fullExtent = new Envelope();
        /// <summary>
        /// -1 means no scale has been chosen yet. Initialize then reads the scale from the native
        /// map instead of pushing this value to it.
        /// </summary>
        private double _scale = -1d;
        private double _rotationAngle;
        private bool _antialiased;
        #endregion

        #region Public events
        public event EventHandler<MapPaintEventArgs> MapPaint;

        /// <summary>
        /// Raised when the <see cref="Map"/> starts to paint. Should not be used by end developer.
        /// </summary>
        [Obsolete("Use MapPaint event")]
        event EventHandler<MapPaintEventArgs> IMapWinFormsEvents.Paint
        {
            // Empty accessors: handlers added through this obsolete interface event are dropped
            // and never raised. Subscribe to MapPaint instead.
            add { }
            remove { }
        }

        /// <summary>
        /// Raised when the <see cref="Map"/> starts synchronizing.
        /// </summary>
        public event EventHandler DataSynchronizationStarted;

        /// <summary>
        /// Raised when the <see cref="Map"/> finishes synchronizing.
        /// </summary>
        public event EventHandler DataSynchronizationFinished;

        /// <summary>
        /// Raised when the <see cref="Map"/> becomes valid or invalid.
        /// </summary>
        public event EventHandler IsValidChanged;

        /// <summary>
        /// Occurs when the <see cref="MapLayerCollection"/> has changed.
        /// </summary>
        public event ListChangedEventHandler MapLayerCollectionChanged;

        /// <summary>
        /// Raised when the <see cref="MapGraphicLayerCollection"/> has changed.
        /// </summary>
        public event EventHandler MapGraphicLayerCollectionChanged;

        /// <summary>
        /// Raised when the <see cref="MapAction"/> property is about to change.
        /// </summary>
        public event EventHandler MapActionChanging;

        /// <summary>
        /// Raised after the <see cref="MapAction"/> property has changed.
        /// </summary>
        public event EventHandler MapActionChanged;

        /// <summary>
        /// Raised whenever the extent of the map (i.e. the footprint of the map on the ground) changes.
        /// The event is raised either by setting the <see cref="Scale"/> or <see cref="Extent"/> properties
        /// or by direct interaction of the user with the map (panning or zooming).
        /// </summary>
        public event EventHandler ExtentChanged;

        /// <summary>
        /// Raised when the <see cref="Map"/> begins drawing layers.
        /// </summary>
        public event EventHandler LayersDrawingStarted;

        /// <summary>
        /// Raised when the <see cref="Map"/> completes drawing layers.
        /// </summary>
        public event EventHandler LayersDrawingCompleted;

        /// <summary>
        /// Raised when the <see cref="Map"/>'s <see cref="RotationAngle"/> property has changed.
        /// </summary>
        public event EventHandler RotationAngleChanged;

        /// <summary>
        /// Raised when a mouse button is pressed while the mouse pointer is within the <see cref="Map"/>'s drawing area.
        /// </summary>
        public event EventHandler<MapMouseEventArgs> MouseDown;

        /// <summary>
        /// Raised when a mouse button is released while the mouse pointer is within the <see cref="Map"/>'s drawing area.
        /// </summary>
        public event EventHandler<MapMouseEventArgs> MouseUp;

        /// <summary>
        /// Raised when the mouse pointer is moved over the <see cref="Map"/>'s drawing area.
        /// </summary>
        public event EventHandler<MapMouseEventArgs> MouseMove;
        #endregion


        /// <summary>
        /// Initializes a new instance of the <see cref="Map"/> class.
        /// </summary>
        /// <remarks>Sets the <see cref="Map"/> control's <see cref="Control.Size"/> to 150 x 150;
        /// <see cref="BackColor"/> to White; and <see cref="RefreshOnDataChange"/> to true.
        /// </remarks>
        public Map()
        {
            // Both delegates must exist before Map_Create is called in Initialize, which takes
            // them as the native render callbacks.
            _renderProgressHandler = OnRenderProgress;
            _graphicRenderingHandler = OnRenderingGraphicLayers;
            // Starts with an invalid handle. Every native call below checks IsInvalid first, so
            // the control works without a native map until the first MapLayer initializes it.
            NativeMapHandle = new NativeMapHandle(IntPtr.Zero);
            RefreshOnDataChange = true;
            _antialiased = true;
            SnappingEnvironment = new SnappingEnvironment(this);
            _geometryFlasher = new GeometryFlasher(this);
            _geometryFlasher.FlashingStarted += OnFlashingStarted;
            _geometryFlasher.FlashingStopped += OnFlashingStopped;
            MapLayers = new MapLayerCollection(this);
            MapGraphicLayers = new MapGraphicLayerCollection(this);
            MapGraphicLayers.ListChanged += OnMapGraphicLayersListChanged;
            // Has no effect here because _useThreadedDrawing already starts true. The native map
            // gets the setting in Initialize.
            UseThreadedDrawing = true;

            BackColor = Color.White;
            Size = new Size(150, 150);
            // The built-in action is bound to this map right away, so it can handle input whenever
            // no user MapAction is set.
            _builtInMapAction.SetMap(this);
            ScaleBar = new ScaleBar(this);
        }

        #region IIMap Members

        /// <summary>
        /// Returns true only when this call did the initialization. On a map already initialized,
        /// it only checks that the layer's spatial reference matches, and throws on a mismatch.
        /// </summary>
        bool IIMap.InitializeAndValidate(MapLayer mapLayer)
        {
            if (((IIMap)this).IsInitialized)
            {
                ValidateSpatialReference(mapLayer);
                return false;
            }

            return Initialize(mapLayer);
        }

        /// <summary>
        /// Resets the map to an initial state
        /// </summary>
        void IIMap.Reset()
        {
            // Set before anything else so the MapAction is deactivated and IsValidChanged fires
            // before the state is torn down.
            IsValid = false;
            if (_spatialReference != null)
                _spatialReference.Dispose();
            _spatialReference = null;

            // Assigned while _spatialReference is null, so the map counts as uninitialized and the
            // empty envelope is stored without being pushed to the native map.
            FullExtent = new Envelope();
            _rotationAngle = 0d;
            _scale = -1d;
            // Any sync still in progress is forgotten; a later Finished call sees 0 and returns
            // without raising the event.
            _synchronizationRefCount = 0;

            // For the native map to reset correctly do not leave the FullExtent to be what it was before (maybe not null or empty)
            // Instead it appropriate to leave it empty.
            if (NativeMapHandle.IsInvalid)
                return;

            NativeMethods.Map_Reset(NativeMapHandle);
            Invalidate();
        }

        /// <summary>
        /// Called when [data synchronization started].
        /// </summary>
        void IIMap.OnDataSynchronizationStarted()
        {
            // Sync notifications are ignored until the map is valid, so the counter only moves
            // after initialization.
            if (IsValid == false)
                return;

            // Only the first of several overlapping syncs raises the event. For example, two
            // starts give counts 1 then 2, and the event fires once.
            int count = Interlocked.Increment(ref _synchronizationRefCount);
            // If we are already synchronizing, then don't raise the event again
            if (count > 1)
                return;

            // Raised on the calling thread. Unlike Finished, this is not marshalled to the UI
            // thread.
            if (DataSynchronizationStarted == null)
                return;

            DataSynchronizationStarted(this, EventArgs.Empty);

        }

        /// <summary>
        /// Called when [data synchronization finished].
        /// </summary>
        void IIMap.OnDataSynchronizationFinished()
        {
            if (IsValid == false)
                return;

            // An atomic read: a Finished call with no matching Started would otherwise drive the
            // count below zero.
            if (Interlocked.CompareExchange(ref _synchronizationRefCount, 0, 0) == 0)
                return;

            int count = Interlocked.Decrement(ref _synchronizationRefCount);
            if (count > 0)
                return;

            if (DataSynchronizationFinished == null)
                return;

            // Subscribers always run on the UI thread. BeginInvoke queues the call and does not
            // wait for it.
            if (InvokeRequired)
                BeginInvoke(DataSynchronizationFinished, this, EventArgs.Empty);
            else
                DataSynchronizationFinished(this, EventArgs.Empty);
        }

        /// <summary>
        /// Called when [map layer data changed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="ESRI.ArcGIS.Mobile.WinForms.DataChangedEventArgs"/> instance containing the event data.</param>
        void IIMap.OnMapLayerDataChanged(object sender, DataChangedEventArgs args)
        {
            // Marshall the call to the UI thread if necessary.
            if (InvokeRequired)
            {
                // Re-posts this same method to the UI thread, so every check below runs only on
                // the UI thread.
                BeginInvoke(new EventHandler<DataChangedEventArgs>(((IIMap)this).OnMapLayerDataChanged), sender, args);
                return;
            }

            if (args == null || RefreshOnDataChange == false)
                return;

            // Compares against the rotated footprint, so a change in a corner that is visible only
            // when rotated still triggers a redraw.
            Envelope mapExtent = RotatedExtent;
            if (mapExtent == null)
                return;

            if (mapExtent.Intersects(args.Extent) == false)
                return;

            MapLayer changedLayer = sender as MapLayer;
            if (changedLayer == null)
                return;

            if (NativeMapHandle.IsInvalid)
                return;

            // Redraws only the layer that changed, using its position in MapLayers.
            NativeMethods.Map_RedrawForMapLayerChanged(NativeMapHandle, MapLayers.IndexOf(changedLayer));
        }

        /// <summary>
        /// Translates colors between windows RGB specification to results in BGR form on the length returned from int.
        /// </summary>
        /// <param name="color">The color.</param>
        /// <returns></returns>
        internal static int TranslateColor(Color color)
        {
            // Packs the color as 0x00BBGGRR and drops alpha. For example, R=0x12, G=0x34, B=0x56
            // gives 0x563412.
            return Convert.ToInt32(color.R) | Convert.ToInt32(color.G) << 8 | (Convert.ToInt32(color.B) << 16);
        }

        /// <summary>
        /// Stops the drawing of all layers.
        /// </summary>
        /// <returns>True.</returns>
        bool IIMap.StopDrawing()
        {
            if (NativeMapHandle.IsInvalid)
                return true;

            NativeMethods.Map_CancelDrawing(NativeMapHandle);
            return true;
        }

        /// <summary>
        /// A null layer cancels all drawing. Otherwise the native map decides, from the layer's
        /// index, whether to cancel, and the result is passed back.
        /// </summary>
        bool IIMap.StopDrawing(MapLayer layer)
        {
            if (layer == null) return ((IIMap) this).StopDrawing();

            if (NativeMapHandle.IsInvalid)
                return true;

            return NativeMethods.Map_CancelDrawingConditional(
                NativeMapHandle, 
                MapLayers.IndexOf(layer));
        }

        /// <summary>
        /// Called when a MapGraphicLayer's DataChanged event fires.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">The <see cref="DataChangedEventArgs"/> instance containing the event data.</param>
        internal void OnMapGraphicLayerDataChanged(object sender, DataChangedEventArgs args)
        {
            // Unlike the MapLayer handler, null args are rejected before marshalling, so a null is
            // never posted to the UI thread.
            if (args == null)
                return;

            if (InvokeRequired)
            {
                BeginInvoke(new EventHandler<DataChangedEventArgs>(OnMapGraphicLayerDataChanged), sender, args);
                return;
            }

            Envelope mapExtent = RotatedExtent;
            if (mapExtent == null)
                return;

            if (!mapExtent.Intersects(args.Extent))
                return;

            if (NativeMapHandle.IsInvalid)
                return;

            // Redraws only the graphic overlays, and only within the changed extent converted to
            // client pixels.
            NativeMethods.Map_RedrawMapGraphicLayers(NativeMapHandle, ToClient(args.Extent));
        }

        /// <summary>
        /// Called when a MapLayer's visibility has changed.
        /// </summary>
        void IIMap.OnMapLayerVisibilityChanged()
        {
            if (NativeMapHandle.IsInvalid)
                return;

            NativeMethods.Map_FullRedraw(NativeMapHandle);
        }

        /// <summary>
        /// Called when map layer list changed.
        /// </summary>
        /// <param name="e">The <see cref="System.ComponentModel.ListChangedEventArgs"/> instance containing the event data.</param>
        void IIMap.OnMapLayerListChanged(ListChangedEventArgs e)
        {
            // The collection-changed event fires even if the native redraw throws.
            try
            {
                ((IIMap) this).OnMapLayerVisibilityChanged();
            }
            finally
            {
                OnMapLayerCollectionChanged(e);
            }
        }

        /// <summary>
        /// Called when the extent of the map has changed
        /// </summary>
        void IIMap.OnExtentChanged()
        {
            // Flashed shapes are drawn at screen positions that no longer hold once the extent
            // moves, so flashing is stopped first.
            _geometryFlasher.StopFlashing();

            // The cached scale is refreshed from the native map, because pan, zoom and resize can
            // change it without going through Scale.
            if (!NativeMapHandle.IsInvalid)
                _scale = NativeMethods.Map_GetScale(NativeMapHandle);

            // Not raised before initialization, so the FullExtent and extent setup during
            // Initialize fires no events.
            if (ExtentChanged != null && ((IIMap)this).IsInitialized)
                ExtentChanged(this, EventArgs.Empty);
        }
        #endregion

        #region Public properties
        /// <summary>
        /// Gets a value indicating whether the control handle has been created.
        /// </summary>
        /// <value>An indicator whether the control handle has been created.</value>
        public new bool IsHandleCreated
        {
            // Hides Control.IsHandleCreated. The flag is set in this class's OnHandleCreated and
            // is never cleared.
            get { return _handleCreated; }
        }
        /// <summary>
        /// Gets a SnappingEnvironment for this Map.  See <see cref="SnappingEnvironment"/> class 
        /// for more information.
        /// </summary>
        /// <value>The SnappingEnvironment instance for this Map.</value>
        public SnappingEnvironment SnappingEnvironment { get; private set; }

        /// <summary>
        /// Gets or sets whether the <c>Map</c> should use the built in navigation functionality.
        /// </summary>
        /// <value><c>true</c> to use built-in navigation functionality; otherwise <c>false</c>.</value>
        /// <remarks>Use built-in navigation causes the <see cref="MapAction"/> property to be ignored. 
        /// Set <c>UseBuiltInNavigation</c> to <c>false</c> to enable the <see cref="MapAction"/> property.</remarks>
        [DefaultValue(true)]
        public bool UseBuiltInNavigation
        {
            get { return _useBuiltInNavigation; }
            set
            {
                if (value == _useBuiltInNavigation)
                    return;
                _useBuiltInNavigation = value;
                // Keeps the built-in action's Active flag in step. Input handlers below still
                // check _useBuiltInNavigation.
                _builtInMapAction.Active = _useBuiltInNavigation;
            }
        }

        /// <summary>
        /// Gets a ScaleBar associated with this map.
        /// </summary>
        public ScaleBar ScaleBar { get; private set; }

        /// <summary>
        /// Gets or sets the background color for <see cref="Map"/>.
        /// </summary>
        /// <value>The background color for <see cref="Map"/>.</value>
        /// <exception cref="System.InvalidOperationException">Thrown if the method is not called from the UI thread.</exception>
        public override Color BackColor
        {
            get { return base.BackColor; }
            set
            {
                // Equality is checked before the thread check, so setting the current color from
                // any thread does nothing and does not throw.
                if (BackColor == value)
                    return;
                if (InvokeRequired)
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);
                base.BackColor = value;
                if (NativeMapHandle.IsInvalid)
                    return;
                // The base color is stored even with no native map; Initialize later pushes
                // BackColor to the native map.
                NativeMethods.Map_SetBackgroundColor(NativeMapHandle, new CoreColor(value), false);
            }
        }

        /// <summary>
        /// Gets or sets the current <c>MapAction</c> of the control.
        /// </summary>
        /// <value>The <c>MapAction</c> of the control.</value>
        public MapAction MapAction
        {
            get { return _mapAction; }
            set
            {
                if (ReferenceEquals(_mapAction, value))
                    return;
                // An action can serve only one map at a time. It must be detached from its old
                // map, by setting that map's MapAction to null, before it is given to this one.
                if (value != null && value.Map != null && !ReferenceEquals(value.Map, this))
                    throw new InvalidOperationException(Resources.InvalidOperationException_MapActionAlreadyAttachedToMap);
                
                // Raised before the old action is deactivated, so subscribers still see the old
                // action in MapAction.
                if (MapActionChanging != null)
                    MapActionChanging(this, EventArgs.Empty);

                if (_mapAction != null)
                {
                    _mapAction.Active = false;
                    // The old action is detached after being deactivated, so it never stays active
                    // without a map.
                    _mapAction.SetMap(null);
                }

                _mapAction = value;
                if (_mapAction != null)
                {
                    _mapAction.SetMap(this);
                    // The new action is active only while the map is valid; the IsValid setter
                    // turns it on and off after that.
                    _mapAction.Active = IsValid;
                }
                if (MapActionChanged != null)
                    MapActionChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets the <see cref="SpatialReference"/> associated with this map control.
        /// </summary>
        /// <remarks>Do not dispose this object directly, the map control manages it for you.</remarks>
        /// <value>The <see cref="SpatialReference"/> associated with this map control.</value>
        public SpatialReference SpatialReference
        {
            get { return _spatialReference; }
        }

        /// <summary>
        /// Gets the <see cref="Unit"/> associated with this map control.
        /// </summary>
        /// <value>The <see cref="Unit"/> associated with this map control.</value>
        public Unit Unit
        {
            get
            {
                if (_spatialReference != null)
                    return _spatialReference.Unit;
                else
                    return null;
            }
        }

        /// <summary>
        /// Gets whether this <c>Map</c> is valid. A <c>Map</c> is considered valid if it has at least one
        /// <see cref="MapLayer"/>.
        /// </summary>
        /// <value>Indication whether a <c>Map</c> is valid.</value>
        public bool IsValid
        {
            get { return _isValid; }
            private set
            {
                if (_isValid == value)
                    return;
                // The field is set before the MapAction and the event are notified, so handlers
                // read the new value.
                _isValid = value;
                if (MapAction != null)
                    MapAction.Active = _isValid;

                OnIsValidChanged();
            }
        }

        /// <summary>
        /// Gets the <see cref="MapLayerCollection"/> associated with this map control.
        /// </summary>
        public MapLayerCollection MapLayers { get; private set; }

        /// <summary>
        /// Gets the <see cref="MapGraphicLayerCollection"/> associated with this map control.
        /// </summary>
        public MapGraphicLayerCollection MapGraphicLayers { get; private set; }

        /// <summary>
        /// Gets the rotation angle of the map, in degrees, clockwise.
        /// </summary>
        /// <value>The rotation angle in degrees clockwise</value>
        /// <remarks>Not in the current release.</remarks>
        public double RotationAngle
        {
            get { return _rotationAngle; }
            // The setter does nothing; the angle changes only through Reset, which sets it to 0.
            set { }
        }

        /// <summary>
        /// Gets or sets the scale of the map.
        /// </summary>
        /// <value>The scale of the map as a ratio (1:1000 maps to 1000).</value>
        /// <remarks>Calling this property will cause the map to redraw.</remarks>
        public double Scale
        {
            get { return _scale; }
            set
            {
                // Checked before the thread check, so setting the current scale from a worker
                // thread does nothing and does not throw.
                if (value == _scale)
                    return;
                
                if (InvokeRequired)
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

                // Passed by ref: the native map may adjust the value, for example by clamping it,
                // and the adjusted value goes back into _scale.
                _scale = value;
                if (!NativeMapHandle.IsInvalid)
                    NativeMethods.Map_SetScale(NativeMapHandle, ref _scale);

                ((IIMap)this).OnExtentChanged();
            }
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Enables the drawing of <c>Map</c> . This is used in cases when the control should not be drawn.
        /// Depending on the needs of the application one may increase drawing speed be disabling the rendering during
        /// some sequence of operations.
        /// </summary>
        /// <returns>The current drawing counter. Use the value returned from this method to ensure proper nesting of
        /// enable/disable drawing calls.</returns>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread</exception>
        public int EnableDrawing()
        {
            // Always returns 0 while there is no native map, so enable and disable calls made
            // before initialization are not counted.
            if (InvokeRequired)
                throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);
            if (NativeMapHandle.IsInvalid)
                return 0;
            // Extra Enable calls do nothing and leave the counter at zero instead of driving it
            // negative.
            if (_drawingDisableCounter == 0)
                return 0;

            // Drawing comes back only when the outermost Disable is matched. For example, with
            // counter 2 one Enable returns 1 and drawing stays off.
            if (_drawingDisableCounter == 1)
                NativeMethods.Map_SetDrawingEnabled(NativeMapHandle, true);
            return --_drawingDisableCounter;
        }

        /// <summary>
        /// Disables the drawing of <c>Map</c> . This is used in cases when the control should not be drawn.
        /// Depending on the needs of the application one may increase drawing speed be disabling the rendering during
        /// some sequence of operations.
        /// </summary>
        /// <returns>The current drawing counter. Use the value returned from this method to ensure proper nesting of
        /// enable/disable drawing calls.</returns>
        public int DisableDrawing()
        {
            // Unlike EnableDrawing, this has no UI thread check.
            if (NativeMapHandle.IsInvalid)
                return 0;

            // The native switch is made only on the first, outermost Disable.
            if (_drawingDisableCounter == 0)
                NativeMethods.Map_SetDrawingEnabled(NativeMapHandle, false);

            return ++_drawingDisableCounter;
        }


        /// <summary>
        /// Gets a value indicating whether drawing is enabled for the <c>Map</c>. This is used in cases when the control should not be drawn.
        /// Depending on the needs of the application one may increase drawing speed be disabling the rendering during
        /// some sequence of operations.
        /// </summary>
        /// <value>The drawing counter.</value>
        public bool DrawingEnabled
        {
            // True whenever the counter is 0, which includes the time before the native map
            // exists.
            get { return _drawingDisableCounter == 0; }
        }

        /// <summary>
        /// Gets or sets drawing the Map with threaded layers or sequentually.
        /// </summary>
        /// <value><c>true</c> to specify threaded drawing; otherwise <c>false</c>.</value>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread</exception>
        /// <remarks>
        /// In case <c>UseThreadedDrawing</c> is set to <c>true</c> the map drawing may be faster especially if drawing 
        /// various remote layers. However there may be instances where it may be beneficial to not use a thread like 
        /// when one or more layers render smaller content that what the <c>Map</c> control will show.</remarks>
        public bool UseThreadedDrawing
        {
            get { return _useThreadedDrawing; }
            set
            {
                if (_useThreadedDrawing == value)
                    return;
                if (InvokeRequired)
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

                _useThreadedDrawing = value;
                if (NativeMapHandle.IsInvalid)
                    return;
                NativeMethods.Map_SetUseThreadedDrawing(NativeMapHandle, _useThreadedDrawing);
            }
        }

        /// <summary>
        /// Turning this on or off in a live map triggers a full redraw through Refresh, which
        /// throws when called off the UI thread.
        /// </summary>
        public bool UseAntialiasedDrawing
        {
            get { return _antialiased; }
            set
            {
                if (_antialiased == value)
                    return;
                if (InvokeRequired)
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

                _antialiased = value;
                if (NativeMapHandle.IsInvalid)
                    return;
                NativeMethods.Map_SetAntialiasingFactor(NativeMapHandle,
                                                     _antialiased ? AntiAliasingOption.TwoByTwo : AntiAliasingOption.None);
                Refresh();
            }
        }


        /// <summary>
        /// Gets or sets whether this <c>Map</c> should refresh when a <see cref="MapLayer"/> or <see cref="MapGraphicLayer"/> raises the <c>DataChanged</c> event.
        /// </summary>
        /// <value>A indication whether this map should refresh when its <see cref="MapLayer"/> or <see cref="MapGraphicLayer"/> changes.</value>
        public bool RefreshOnDataChange { get; set; }

        /// <summary>
        /// Gets the DPI of the device.
        /// </summary>
        public int Dpi
        {
            get 
            {
                // Design mode reports a fixed 96 DPI instead of the native value.
                if (Site != null && Site.DesignMode)
                    return 96;

                return NativeMethods.GetDPI(); 
            }
        }

        /// <summary>
        /// Gets the offscreen image of the map.
        /// </summary>
        internal MapImage OffscreenImage { get; private set; }

        /// <summary>
        /// Gets whether we are in design mode.
        /// </summary>
        internal bool DesignMode
        {
            get
            {
                // Hides Component.DesignMode and always returns false; Dpi checks Site.DesignMode
                // directly instead.
                return false;
            }
        }

        #region IIMap Members

        /// <summary>
        /// Gets whether or not the map is initialized.
        /// </summary>
        bool IIMap.IsInitialized
        {
            // Both a spatial reference and a live native handle are needed. Reset and a failed
            // Initialize clear the reference, so the map counts as uninitialized even with a
            // handle.
            get { return _spatialReference != null && NativeMapHandle != null && !NativeMapHandle.IsInvalid; }
        }

        /// <summary>
        /// Whether the map has a spatial reference and a native map, as the map actions and
        /// sketch tools check before they act.
        /// </summary>
        internal bool IsInitialized
        {
            get { return ((IIMap)this).IsInitialized; }
        }

        /// <summary>
        /// Gets the width of the control.
        /// </summary>
        int IIMap.ControlWidth
        {
            get { return ClientSize.Width; }
        }

        /// <summary>
        /// Gets the height of the control.
        /// </summary>
        int IIMap.ControlHeight
        {
            get { return ClientSize.Height; }
        }

        /// <summary>
        /// Gets the native map object.
        /// </summary>
        NativeMapHandle IIMap.NativeMap
        {
            get { return this.NativeMapHandle; }
        }
        #endregion

        /// <summary>
        /// Gets the handle of the native map.
        /// </summary>
        internal NativeMapHandle NativeMapHandle { get; private set; }
        #endregion

        #region Private methods

        private void ValidateSpatialReference(MapLayer mapLayer)
        {
            // Layers with no spatial reference are accepted without a check.
            if (mapLayer == null || mapLayer.SpatialReference == null)
                return;

            // In order to be able to add a MapLayer to an existing Map the MapLayer's and the
            // Map's spatial references must match.
            if (!mapLayer.SpatialReference.EquivalentTo(SpatialReference))
                throw new InvalidSpatialReferenceException(Resources.InvalidOperationException_MapSpatialReferenceMismatch);
        }

        /// <summary>
        /// Builds the native map, or reuses an existing handle, from the first layer's settings.
        /// The native map is set up before _spatialReference is assigned, so IsInitialized stays
        /// false until the end, and setting FullExtent does not yet reach the native map.
        /// </summary>
        private bool Initialize(MapLayer mapLayer)
        {
            if (mapLayer == null)
                return false;

            if (mapLayer.SpatialReference == null)
                return false;

            try
            {
                if (NativeMapHandle.IsInvalid)
                    NativeMapHandle = NativeMethods.Map_Create(_renderProgressHandler, _graphicRenderingHandler);
                NativeMethods.Map_SetUseThreadedDrawing(NativeMapHandle, _useThreadedDrawing);
                // Drawing is turned on regardless of _drawingDisableCounter, so DisableDrawing
                // calls made before initialization are not kept.
                NativeMethods.Map_SetDrawingEnabled(NativeMapHandle, true);
                NativeMethods.Map_SetRotationAngle(NativeMapHandle, ref _rotationAngle);
                NativeMethods.Map_SetBackgroundColor(NativeMapHandle, new CoreColor(BackColor), false);
                var antialiasing = _antialiased ? AntiAliasingOption.TwoByTwo : AntiAliasingOption.None;
                NativeMethods.Map_SetAntialiasingFactor(NativeMapHandle, antialiasing);
                Size size = ClientSize;
                NativeMethods.Map_SetSize(NativeMapHandle, ref size);
                // Only stored here, because the map is not yet initialized. Map_SetFullExtent is
                // not called by this line.
                FullExtent = mapLayer.FullExtent;

                // A positive factory code is the preferred way to build the spatial reference;
                // otherwise the coordinate system string is used.
                if (mapLayer.SpatialReference.FactoryCode > 0)
                    _spatialReference = SpatialReference.Create(mapLayer.SpatialReference.FactoryCode);
                else
                    _spatialReference = SpatialReference.Create(mapLayer.SpatialReference.CoordinateSystemString);

                // The native map needs the map unit's size in inches to work out the scale.
                double unitFactor = _spatialReference.Unit.InchUnitFactor;
                NativeMethods.Map_SetInchUnitFactor(NativeMapHandle, ref unitFactor);

                NativeMethods.Map_SetCurrentExtent(NativeMapHandle, mapLayer.InitialExtent);

                // A scale set before initialization wins over the initial extent's scale;
                // otherwise the scale is read from the extent just applied.
                if (_scale > 0)
                    NativeMethods.Map_SetScale(NativeMapHandle, ref _scale);
                else
                    _scale = NativeMethods.Map_GetScale(NativeMapHandle);

                IsValid = true;
            }
            catch (Exception)
            {
                // Clearing this keeps IsInitialized false after a failure, so a later call tries
                // initialization again. The native handle is kept.
                _spatialReference = null;
                throw;
            }

            return true;
        }

        private void OnMapGraphicLayersListChanged(object sender, ListChangedEventArgs e)
        {
            OnMapGraphicLayerCollectionChanged();
        }

        /// <summary>
        /// Called when the map layer collection changes.
        /// </summary>
        /// <param name="e">The <see cref="System.ComponentModel.ListChangedEventArgs"/> instance containing the event data.</param>
        private void OnMapLayerCollectionChanged(ListChangedEventArgs e)
        {
            if (MapLayerCollectionChanged != null)
                MapLayerCollectionChanged(this, e);
        }

        /// <summary>
        /// Called when the map graphic layer collection changes.
        /// </summary>
        private void OnMapGraphicLayerCollectionChanged()
        {
            if (MapGraphicLayerCollectionChanged != null)
                MapGraphicLayerCollectionChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Called when the layers drawing begins.
        /// </summary>
        private void OnLayersDrawingStarted()
        {
            if (LayersDrawingStarted != null)
                LayersDrawingStarted(this, EventArgs.Empty);
        }

        /// <summary>
        /// Called when the layed drawing completes.
        /// </summary>
        private void OnLayersDrawingCompleted()
        {
            if (LayersDrawingCompleted != null)
                LayersDrawingCompleted(this, EventArgs.Empty);
        }

        /// <summary>
        /// Called when the rotation angle changes.
        /// </summary>
        private void OnRotationAngleChanged()
        {
            _geometryFlasher.StopFlashing();
            if (RotationAngleChanged != null)
                RotationAngleChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Called when the IsValid property changes.
        /// </summary>
        private void OnIsValidChanged()
        {
            if (IsValidChanged != null)
                IsValidChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Called when geometry flashing of map starts.   Stores current RefreshOnDataChange setting and sets it to 
        /// flase.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void OnFlashingStarted(object sender, EventArgs eventArgs)
        {
            _flashRefreshSave = RefreshOnDataChange;
            RefreshOnDataChange = false;
        }

        /// <summary>
        /// Called when the flashing geometry has stopped.   Restores RefreshOnDataChange to state prior to flash.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="eventArgs"></param>
        private void OnFlashingStopped(object sender, EventArgs eventArgs)
        {
            RefreshOnDataChange = _flashRefreshSave;
        }


        #endregion

        #region Threaded callback support
        private enum MapRenderingProgress
        {
            Blank = 0,
            Processing = 1,
            Finished = 2,
            Labeled = 3
        }

        /// <summary>
        /// Called when rendering progress has changed.
        /// </summary>
        /// <param name="contexthandle">The contexthandle.</param>
        /// <param name="renderProgress">The render progress.</param>
        /// <param name="updateRect">The updateRect.</param>
        private void OnRenderProgress(IntPtr contexthandle, RenderProgress renderProgress, CoreRectangle updateRect)
        {
            if (InvokeRequired)
            {
                // The rectangle is copied before posting; the posted call runs later, on the UI
                // thread.
                BeginInvoke(_renderProgressHandler, contexthandle, renderProgress, new CoreRectangle(updateRect));
                return;
            }
            switch (renderProgress)
            {
                case RenderProgress.Started:
                    OnLayersDrawingStarted();
                    break;
                case RenderProgress.Update:
                    Invalidate(new Rectangle(updateRect.XOrigin, updateRect.YOrigin, updateRect.Width, updateRect.Height));
                    // Update forces the invalidated area to be painted now, so progressive
                    // rendering is seen as it arrives.
                    Update(); // Force the WM_PAINT message to get fired off.
                    break;
                case RenderProgress.Canceled:
                // Canceled and finished-with-no-update both end the drawing pass but change
                // nothing on screen, so only the completed event fires.
                case RenderProgress.FinishedNoUpdate:
                    OnLayersDrawingCompleted();
                    break;
                case RenderProgress.Finished:
                    Invalidate(new Rectangle(updateRect.XOrigin, updateRect.YOrigin, updateRect.Width, updateRect.Height));
                    Update(); // Force the WM_PAINT message to get fired off.
                    OnLayersDrawingCompleted();
                    break;
            }
        }

        /// <summary>
        /// Called by the native renderer to draw graphic layers onto its offscreen image. Returning
        /// false tells it there was nothing to draw.
        /// </summary>
        private bool OnRenderingGraphicLayers(IntPtr contexthandle)
        {
            if (MapGraphicLayers.Count == 0)
                return false;

            using (MapImage offscreenImage = new MapImage(this))
            {
                // The graphic layers are drawn over the current offscreen image, which is then
                // written back.
                offscreenImage.FetchOffscreenImage(true);

                foreach (MapGraphicLayer layer in MapGraphicLayers)
                {
                    layer.Draw(offscreenImage.MapSurface);
                }
                offscreenImage.ReplaceOffscreenImage(0);
            }
            return true;
        }
        #endregion

        #region Map methods
        /// <summary>
        /// Gets the rectangles that will be repainted when drawing occurs.  An empty 
        /// rectangle denotes that a rectangle was not requested.
        /// </summary>
        /// <returns></returns>
        public Rectangle[] GetRedrawRectangles()
        {
            // Unlike most members, this does not check for a valid handle first.
            CoreRectangle[] redrawRectangles = NativeMethods.Map_GetRedrawRectangles(NativeMapHandle);
            // Always returns two rectangles; a slot with no matching native rectangle is left as
            // Rectangle.Empty.
            Rectangle[] rects = new Rectangle[2];
            if (redrawRectangles.Length > 0)
            {
                rects[0] = new Rectangle(redrawRectangles[0].XOrigin, redrawRectangles[0].YOrigin,
                    redrawRectangles[0].Width, redrawRectangles[0].Height);
            }

            if (redrawRectangles.Length > 1)
            {
                rects[1] = new Rectangle(redrawRectangles[1].XOrigin, redrawRectangles[1].YOrigin,
                    redrawRectangles[1].Width, redrawRectangles[1].Height);
            }

            return rects;
        }

        /// <summary>
        /// Gets or sets the current <see cref="Envelope"/> for the map.
        /// </summary>
        /// <value>The current <see cref="Envelope"/> for the map.</value>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread.</exception>
        /// <exception cref="System.ArgumentNullException">Thrown if the call is made with null <see cref="Envelope"/></exception>
        public Envelope Extent
        {
            get
            {
                if (!((IIMap)this).IsInitialized)
                    return null;

                return NativeMethods.Map_GetCurrentExtent(NativeMapHandle);
            }
            set
            {
                // Before initialization the assignment is dropped without a check, even a null
                // value or a call from a worker thread.
                if (!((IIMap)this).IsInitialized)
                    return;

                if (value == null)
                    throw new ArgumentNullException("value");

                if (InvokeRequired)
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

                // A false result means the native map did not change the extent, so only a repaint
                // is asked for and no ExtentChanged fires.
                if (NativeMethods.Map_SetCurrentExtent(NativeMapHandle, value))
                    ((IIMap)this).OnExtentChanged();
                else
                    Invalidate();
            }
        }

        /// <summary>
        /// Pans the <see cref="Map"/> a certain number of pixels.
        /// </summary>
        /// <param name="dx">Number of pixels to move map horizontally.</param>
        /// <param name="dy">Number of pixels to move map vertically.</param>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread.</exception>
        public void Pan(int dx, int dy)
        {
            // An uninitialized map and a zero pan are both ignored before the thread check.
            if (!((IIMap)this).IsInitialized || (dx == 0 && dy == 0))
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

            if (NativeMethods.Map_Pan(NativeMapHandle, dx, dy))
                ((IIMap)this).OnExtentChanged();
            else
                Invalidate();
        }

        /// <summary>
        /// Gets or sets the full extent of the map.
        /// </summary>
        /// <value>The <see cref="Envelope"/> for the map.</value>
        /// <remarks>
        /// <para>
        /// The <see cref="Map.FullExtent">full extent</see> is defined as the minimum bounding envelope that
        /// covers the union of the spatial extents of all <see cref="MapLayers">MapLayers</see> in this
        /// map at the time when the map is initialized based on the one <see cref="MapLayer"/> added
        /// during initialization.</para>
        /// <para>Note that the full extent is only set once and will not change as new layers are
        /// added to the map after it has been initialized.</para>
        /// </remarks>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread.</exception>
        /// <exception cref="System.ArgumentNullException">Thrown if the assignment is made with a null envelope</exception>
        public Envelope FullExtent
        {
            // Returns a copy, so changing the result does not change the stored full extent.
            get { return new Envelope(_fullExtent); }
            set
            {
                if (InvokeRequired)
                    throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

                if (value == null)
                    throw new ArgumentNullException("value");

                // The caller's instance is stored as is. It reaches the native map only once
                // initialized.
                _fullExtent = value;
                if (!((IIMap)this).IsInitialized)
                    return;

                NativeMethods.Map_SetFullExtent(NativeMapHandle, _fullExtent);
            }
        }

        /// <summary>
        /// Gets the rotated extent of the map control. This is the <c>Extent</c> property rotated around the center of
        /// the <c>Extent</c> by the <c>RotationAngle</c>.
        /// </summary>
        /// <value>The rotated extent of the map control.</value>
        public Envelope RotatedExtent
        {
            get
            {
                if (!((IIMap)this).IsInitialized)
                    return null;
                return NativeMethods.Map_GetRotatedExtent(NativeMapHandle);
            }
        }

        /// <summary>
        /// Makes a geometry flash for <c>count</c> times by using the specified <c>Pen</c>, <c>SolidBrush</c>, 
        /// radius of the point and delay between flashes.
        /// </summary>
        /// <param name="pen">The <c>Pen</c> to use to draw the geometry.</param>
        /// <param name="brush">The <c>SolidBrush</c> to use to fill polygons and points.</param>
        /// <param name="pointSize">Size in device independent units of a point on screen.</param>
        /// <param name="delay">Delay in milliseconds before drawing.</param>
        /// <param name="count">Number of times to flash.</param>
        /// <param name="geometry">Geometry to flash.</param>
        public void FlashGeometry(Pen pen, SolidBrush brush, int pointSize, int delay, int count, IGeometry geometry)
        {
            // Wraps the single geometry so both overloads go through the same flasher.
            IGeometry[] geoms = { geometry };
            FlashGeometry(pen, brush, pointSize, delay, count, geoms);
        }

        /// <summary>
        /// Makes an array of geometries flash for <c>count</c> times by using the specified <c>Pen</c>, <c>SolidBrush</c>, 
        /// radius of the point and delay between flashes.
        /// </summary>
        /// <param name="pen">The <c>Pen</c> to use to draw the geometry.</param>
        /// <param name="brush">The <c>SolidBrush</c> to use to fill polygons and points.</param>
        /// <param name="pointSize">Size in device independent units of a point on screen.</param>
        /// <param name="delay">Delay in milliseconds before drawing.</param>
        /// <param name="count">Number of times to flash.</param>
        /// <param name="geometryArray">Array of geometries to flash.</param>
        public void FlashGeometry(Pen pen, SolidBrush brush, int pointSize, int delay, int count, IGeometry[] geometryArray)
        {
            _geometryFlasher.Flash(pen, brush, pointSize, delay, count, geometryArray);
        }

        /// <summary>
        /// Centers the <see cref="Map"/>'s <see cref="Extent"/> about a given <see cref="Coordinate"/>.
        /// </summary>
        /// <param name="location">The <c>Coordinate</c> to center the map about.</param>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread.</exception>
        public void CenterAt(Coordinate location)
        {
            if (location == null)
                return;
            if (!((IIMap)this).IsInitialized)
                return;
            if (InvokeRequired)
                throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

            // Extent returns an envelope that is centered and then assigned back, so it goes
            // through the setter's native update and ExtentChanged.
            Envelope extent = Extent;
            extent.CenterAt(location.X, location.Y);
            Extent = extent;
        }

        /// <summary>
        /// Converts the specified client (device) coordinate to a coordinate in map world coordinates.
        /// </summary>
        /// <param name="x">The integer X-coordinate value</param>
        /// <param name="y">The integer Y-coordinate value</param>
        /// <returns>The specified client (device) coordinates in map world coordinates.</returns>
        public Coordinate ToMap(int x, int y)
        {
            Point point = new Point(x, y);
            return ToMap(point);
        }

        /// <summary>
        /// Converts the specified client (device) coordinate to a coordinate in map world coordinates.
        /// </summary>
        /// <param name="screenPoint">The client (screen) point to convert.</param>
        /// <returns>The specified client (device) coordinates in map world coordinates.</returns>
        public Coordinate ToMap(Point screenPoint)
        {
            if (!((IIMap)this).IsInitialized)
                return null;

            return NativeMethods.Map_ConvertPointToMap(NativeMapHandle, screenPoint);
        }

        /// <summary>
        /// Converts the specified client (device) extent to an extent in map coordinates.
        /// </summary>
        /// <param name="screenExtent">A <c>Rectangle</c> that defines the client extent to be converted to an extent in
        /// map coordinates.</param>
        /// <returns>The specified client (device) extent in map world coordinates.</returns>
        public Envelope ToMap(Rectangle screenExtent)
        {
            if (!((IIMap)this).IsInitialized)
                return null;

            return NativeMethods.Map_ConvertRectToMap(NativeMapHandle, screenExtent);
        }

        /// <summary>
        /// Converts a distance in client coordinates to map coordinates.
        /// </summary>
        /// <param name="screenDistance">The Windows client distance to be converted to map coordinates.</param>
        /// <returns>The distance in map coordinates that corresponds to the specified <c>screenDistance</c>.</returns>
        public double ToMap(int screenDistance)
        {
            if (!((IIMap)this).IsInitialized)
                return double.NaN;

            return NativeMethods.Map_ConvertDistanceToMap(NativeMapHandle, screenDistance);
        }

        /// <summary>
        /// Converts the specified map world coordinate to an absolute screen coordinate.
        /// </summary>
        /// <param name="mapCoordinate">Coordinate in the Map.</param>
        /// <returns>Absolute point on the screen.</returns>
        public Point ToClient(Coordinate mapCoordinate)
        {
            // Null, empty or uninitialized input gives Point.Empty, which cannot be told apart
            // from a real point at (0,0).
            if (mapCoordinate == null || mapCoordinate.IsEmpty || !((IIMap)this).IsInitialized)
                return Point.Empty;

            return NativeMethods.Map_ConvertPointToScreen(NativeMapHandle, mapCoordinate.X, mapCoordinate.Y);
        }

        /// <summary>
        /// Converts the specified map <see cref="Envelope"/> to a <see cref="Rectangle"/> in Control coordinates.
        /// </summary>
        /// <param name="extent">The extent in map world coordinates to convert to screen coordinates</param>
        /// <returns>The extent in client coordinates.</returns>
        public Rectangle ToClient(Envelope extent)
        {
            if (extent == null)
                throw new ArgumentNullException("extent");
            if (!((IIMap)this).IsInitialized || extent.IsEmpty)
                return Rectangle.Empty;

            return NativeMethods.Map_ConvertRectToScreen(NativeMapHandle, extent);
        }

        /// <summary>
        /// Converts the specified distance in map coordinates to a distance in client coordinates.
        /// </summary>
        /// <param name="mapDistance">The distance in map world coordinates to convert to Windows client coordinates.</param>
        /// <returns>The distance in client coordinates that corresponds to the specified <c>mapDistance</c>.</returns>
        public int ToClient(double mapDistance)
        {
            // -1 means not initialized; a real converted distance is not negative.
            if (!((IIMap)this).IsInitialized)
                return -1;

            return NativeMethods.Map_ConvertDistanceToScreen(NativeMapHandle, ref mapDistance);
        }

        /// <summary>
        /// Forces the whole <c>Map</c> to be recalculated and redrawn on the UI thread. This will cause a flash.
        /// </summary>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread</exception>
        public override void Refresh()
        {
            // Checked before the thread check, so before a native map exists this does nothing
            // from any thread. It also does not call base.Refresh.
            if (NativeMapHandle.IsInvalid)
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);
            NativeMethods.Map_FullRedraw(NativeMapHandle);
        }

        /// <summary>
        /// Invalidates the given envelope in map world coordinates.
        /// </summary>
        /// <param name="envelope">The extent in map world coordinates to invalidate; an empty or null envelope causes
        /// the entire Map control to be invalidated.</param>
        /// <exception cref="System.InvalidOperationException">Thrown if the call is not made from the UI thread</exception>
        public void Invalidate(Envelope envelope)
        {
            // Ignored until the map is valid, even with a null envelope.
            if (!IsValid)
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Resources.InvalidOperationException_InvokeRequired);

            if (envelope == null || envelope.IsEmpty)
            {
                Invalidate();
                return;
            }

            // The map envelope is turned into client pixels; ToClient gives Rectangle.Empty when
            // not initialized.
            var invalidRectangle = ToClient(envelope);
            Invalidate(invalidRectangle);
        }

        /// <summary>
        /// Creates an in memory image of the <see cref="Map"/> control.
        /// </summary>
        /// <returns>A <see cref="Bitmap"/> of the current <c>Map</c>.</returns>
        public Bitmap ToBitmap()
        {
            if (NativeMapHandle.IsInvalid)
                return null;
            return NativeMethods.Map_CopyOffscreenImage(NativeMapHandle);
        }
        #endregion

        #region Map drawing cancellation methods
        /// <summary>
        /// Gets the map drawing cancel reference. This can be used to check if drawing has been cancelled
        /// By manually settings to non-zero, one may cancel drawing of the map. Native methods set this to 
        /// non-zero if drawing is cancelled from this API.
        /// </summary>
        /// <returns></returns>
        public IntPtr GetMapDrawingCancelReference()
        {
            if (NativeMapHandle.IsInvalid)
                return IntPtr.Zero;

            return NativeMethods.Map_GetDrawingCanceledRef(NativeMapHandle);
        }
        #endregion

        #region Control methods
        /// <summary>
        /// Raises the <see cref="Control.HandleCreated"/> event.
        /// </summary>
        /// <param name="eventArgs">An <see cref="EventArgs"/> that contains the event data.</param>
        protected override void OnHandleCreated(EventArgs eventArgs)
        {
            // The flag is set before the base raises the HandleCreated event.
            _handleCreated = true;
            base.OnHandleCreated(eventArgs);
        }

        /// <summary>
        /// Releases the resources used by the <c>Control</c> 
        /// </summary>
        /// <param name="disposing">
        /// true to release both managed and unmanaged resources; false to release only unmanaged resources.
        /// 
        /// <para>Note that this method is called twice during the lifetime of a <c>Control</c> instance.  When the user
        /// calls <c>Dispose</c> directly or indirectly, the method is called with <c>disposing</c> set to true.
        /// </para>
        /// <para>The second/final time this method is called is from within the destructor method.  Namely, if 
        /// <c>disposing</c> is false, then any action that would interact with other Managed objects, then this 
        /// method will cause unexpected behavior or a likely crash.</para>
        /// </param>
        protected override void Dispose(bool disposing)
        {
            // CompareExchange with 1 and 1 is an atomic read. After the first full teardown, later
            // calls skip straight to the base.
            if (Interlocked.CompareExchange(ref _disposed, 1, 1) == 1)
            {
                base.Dispose(disposing);
                return;
            }

            try
            {
                // Native drawing is switched off first, so render callbacks stop while managed
                // state is being released.
                if (!NativeMapHandle.IsInvalid)
                    NativeMethods.Map_SetDrawingEnabled(NativeMapHandle, false);
                if (disposing)
                {
                    if (OffscreenImage != null)
                        OffscreenImage.Dispose();
                    OffscreenImage = null;

                    if (_geometryFlasher != null)
                    {
                        _geometryFlasher.FlashingStarted -= OnFlashingStarted;
                        _geometryFlasher.FlashingStopped -= OnFlashingStopped;
                        _geometryFlasher.Dispose();
                        _geometryFlasher = null;
                    }
                    _drawingDisableCounter = 0;

                    if (MapLayers != null)
                    {
                        // The layers are copied and the collection cleared before disposing them,
                        // so each layer is out of the map before Dispose runs on it.
                        var disposableLayers = new List<MapLayer>();
                        foreach (var layer in MapLayers)
                        {
                            if (layer == null)
                                continue;
                            disposableLayers.Add(layer);
                        }
                        MapLayers.Clear();
                        foreach (var disposableLayer in disposableLayers)
                        {
                            ((IDisposable)disposableLayer).Dispose();
                        }
                    }
                }
                // The native handle is released on both the disposing and the finalizer path.
                if (NativeMapHandle != null)
                    NativeMapHandle.Dispose();
                NativeMapHandle = null;
                // Set only after teardown succeeds. If it throws, a later Dispose tries the
                // teardown again.
                Interlocked.Exchange(ref _disposed, 1);
            }
            finally
            {
                // The base Dispose always runs, even if native teardown throws.
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Raises the <see cref="Control.Resize"/> event.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> that contains the event data.</param>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            if (NativeMapHandle.IsInvalid)
                return;

            Size size = ClientSize;
            // Map_SetSize returns whether the extent changed, and ExtentChanged is raised only
            // then.
            if (NativeMethods.Map_SetSize(NativeMapHandle, ref size))
                ((IIMap)this).OnExtentChanged();

            // The offscreen buffer is rebuilt to match the new client size.
            if (OffscreenImage != null)
                OffscreenImage.Initialize();
        }

        /// <summary>
        /// Raises the <see cref="Control.Paint"/> event.
        /// </summary>
        /// <param name="e">A <see cref="PaintEventArgs"/> that contains the event data.</param>
        protected override void OnPaint(PaintEventArgs e)
        {
            if (!((IIMap)this).IsInitialized)
            {
                PaintUninitializeMap(e);
                base.OnPaint(e);
                return;
            }
            // The offscreen image is created on the first paint after initialization and reused
            // until dispose.
            if (OffscreenImage == null)
                OffscreenImage = new MapImage(this);

            // When no offscreen image is available, MapPaint subscribers draw straight onto the
            // screen Graphics.
            if (!OffscreenImage.FetchOffscreenImage(false))
            {
                OnMapPaint(e);
                base.OnPaint(e);
                return;
            }

            // Overlays are drawn onto the offscreen bitmap and then copied to the screen in one
            // step, which avoids flicker.
            var offscreenArgs = new PaintEventArgs(OffscreenImage.Graphics, e.ClipRectangle);
            OnMapPaint(offscreenArgs);
            base.OnPaint(offscreenArgs);

             // Compose the control
            e.Graphics.DrawImage(OffscreenImage.Bitmap, 0, 0);
        }

        /// <summary>
        /// Called when [map paint].
        /// </summary>
        /// <param name="e">The <see cref="System.Windows.Forms.PaintEventArgs"/> instance containing the event data.</param>
        private void OnMapPaint(PaintEventArgs e)
        {
            if (MapPaint != null)
                MapPaint(this, new MapPaintEventArgs(this, e));
        }

        /// <summary>
        /// Paints an un-initialize map control design-time art and user-set Text.
        /// </summary>
        /// <param name="e">The <see cref="System.Windows.Forms.PaintEventArgs"/> instance containing the event data.</param>
        private void PaintUninitializeMap(PaintEventArgs e)
        {
            var f = new StringFormat();
            f.Alignment = StringAlignment.Center;
            f.LineAlignment = StringAlignment.Center;

            // With a Site, the product caption and site name are shown; otherwise the control's
            // Text is shown, and nothing is drawn when it is empty.
            var text = Site != null ? string.Format(CultureInfo.InvariantCulture, "ESRI ArcGIS Mobile\n\r{0}", Site.Name) : Text;
            if (!string.IsNullOrEmpty(text))
                e.Graphics.DrawString(text, Font, new SolidBrush(ForeColor), ClientRectangle, f);
        }
        private bool _handleCreated;

        /// <summary>
        /// Paints the background of the control.
        /// </summary>
        /// <param name="pevent">A <see cref="PaintEventArgs"/> that contains the event data.</param>
        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // Once initialized, the offscreen bitmap covers the whole control, so the background
            // is not erased.
            if (((IIMap)this).IsInitialized)
                return;
            base.OnPaintBackground(pevent);
        }

        /// <summary>
        /// Raises the <see cref="Control.Click"/> event.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> that contains the event data.</param>
        protected override void OnClick(EventArgs e)
        {
            // This is required to gain focus -- focus is needed to capture key inputs and to allow zoom on mouse scroll.
            try
            {
                // Focus is needed so key input and the mouse wheel reach this control.
                if (!Focused)
                    Focus();
            }
            finally
            {
                base.OnClick(e);
            }
        }

        /// <summary>
        /// Raises the <see cref="Control.DoubleClick"/> event.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> that contains the event data.</param>
        protected override void OnDoubleClick(EventArgs e)
        {
            // A user MapAction takes priority; the built-in action gets input only when none is
            // set and built-in navigation is on.
            if (MapAction != null)
                MapAction.OnDoubleClick(e);
            else if (_useBuiltInNavigation)
            {
                // The built-in action is activated on every use, because other code may have
                // turned it off.
                _builtInMapAction.Active = true;
                _builtInMapAction.OnDoubleClick(e);
            }
            base.OnDoubleClick(e);
        }



        /// <summary>
        /// Raises the <see cref="Control.MouseDown"/> event.
        /// </summary>
        /// <param name="e">A <see cref="MouseEventArgs"/> that contains the event data.</param>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            // When nobody would use the event, it returns early and skips the native point
            // conversion.
            if (MouseDown == null && MapAction == null && !_useBuiltInNavigation)
                return;

            // Button, x and y come from the Windows event. The map coordinate is null before
            // initialization.
            var args = new MapMouseEventArgs(e.Button, -1, e.X, e.Y, -1, ToMap(e.X, e.Y));
            if (MapAction != null)
                MapAction.OnMouseDown(args);
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnMouseDown(args);
            }
            // Subscribers are called after the MapAction, so they see any state the action
            // changed.
            if (MouseDown != null)
                MouseDown(this, args);
        }

        /// <summary>
        /// Raises the <see cref="Control.MouseMove"/> event.
        /// </summary>
        /// <param name="e">A <see cref="MouseEventArgs"/> that contains the event data.</param>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (MouseMove == null && MapAction == null && !_useBuiltInNavigation)
                return;

            var args = new MapMouseEventArgs(e.Button, -1, e.X, e.Y, -1, ToMap(e.X, e.Y));
            if (MapAction != null)
                MapAction.OnMouseMove(args);
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnMouseMove(args);
            }
            if (MouseMove != null)
                MouseMove(this, args);
        }


        /// <summary>
        /// Handles the MouseUp event for this control.
        /// </summary>
        /// <param name="e">The event data for this control's MouseUp event.</param>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (MouseUp == null && MapAction == null && !_useBuiltInNavigation)
                return;

            var args = new MapMouseEventArgs(e.Button, -1, e.X, e.Y, -1, ToMap(e.X, e.Y));
            if (MapAction != null)
                MapAction.OnMouseUp(args);
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnMouseUp(args);
            }
            if (MouseUp != null)
                MouseUp(this, args);
        }

        /// <summary>
        /// Raises the <see cref="Control.KeyDown"/> event.
        /// </summary>
        /// <param name="e">A <see cref="KeyEventArgs"/> that contains the event data.</param>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (MapAction != null)
                MapAction.OnKeyDown(e);
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnKeyDown(e);
            }
            base.OnKeyDown(e);
        }

        /// <summary>
        /// Raises the <see cref="Control.KeyPress"/> event.
        /// </summary>
        /// <param name="e">A <see cref="KeyPressEventArgs"/> that contains the event data.</param>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (MapAction != null)
                MapAction.OnKeyPress(e);
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnKeyPress(e);
            }
            base.OnKeyPress(e);
        }

        /// <summary>
        /// Raises the <see cref="Control.KeyUp"/> event.
        /// </summary>
        /// <param name="e">A <see cref="KeyEventArgs"/> that contains the event data.</param>
        protected override void OnKeyUp(KeyEventArgs e)
        {
            if (MapAction != null)
                MapAction.OnKeyUp(e);
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnKeyUp(e);
            }
            base.OnKeyUp(e);
        }


        /// <summary>
        /// Raises the <see cref="Control.ParentChanged"/> event. A map taken out of its form keeps
        /// a window, as on the handheld, so its owner may still invoke on it; here the window goes
        /// with that of a modal form the map was in when the form closed.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> that contains the event data.</param>
        protected override void OnParentChanged(EventArgs e)
        {
            base.OnParentChanged(e);
            if (Parent == null && !base.IsHandleCreated && !IsDisposed && !Disposing)
                CreateHandle();
        }

        /// <summary>
        /// Raises the <c>HandleDestroyed</c> event.
        /// </summary>
        /// <param name="e">A <see cref="EventArgs"/> that contains the event data.</param>
        protected override void OnHandleDestroyed(EventArgs e)
        {
            try
            {
                // Counter is cleared with the handle destroyed.
                _drawingDisableCounter = 0;
            }
            finally
            {
                base.OnHandleDestroyed(e);
            }
        }

        #endregion

        #region IMap Members

        object IMap.Invoke(Delegate a, object[] b)
        {
            // Calls Control.Invoke directly. It blocks until the delegate has run on the UI
            // thread.
            return base.Invoke(a, b);
        }

        #endregion
    }
}
