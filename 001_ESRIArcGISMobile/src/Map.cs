/*
 * Hosts a WinForms control that wraps a native map renderer handle. Size, scale, extent, rotation,
 * background colour and antialiasing settings are forwarded to the native map, and its offscreen
 * image is copied to the window when painting. The first layer passed through
 * IIMap.InitializeAndValidate fixes the spatial reference, maximum extent and initial extent;
 * later layers must match that reference and only widen the maximum extent. Render progress from
 * the native side arrives in OnRenderProgress, which invalidates the updated area and raises
 * drawing start and completion events. Mouse and key input goes to the current map action, or to a
 * built-in navigation action when no action is current.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using System.Threading;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MapActions;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Sketch;
using ESRI.ArcGIS.Mobile.Exceptions;
using ESRI.ArcGIS.Mobile.Native;
using ESRI.ArcGIS.Mobile.CoreApi;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Many setters and view methods throw InvalidOperationException off the UI thread, while
    /// data-change and render callbacks re-post themselves to it with BeginInvoke.
    /// </summary>
    [DesignerCategory("code")]
    public class Map : Control, IIMap, IMap, IMapEvents, IMapWinFormsEvents
    {
        #region Static

        /// <summary>
        /// Compared against the layerIndex argument of OnRenderProgress: Processing marks the start
        /// of a pass, a value below Finished means drawing is still running, and Finished or above
        /// ends the pass.
        /// </summary>
        private enum RenderProgress
        {
            Blank,
            Processing,
            Finished,
            Labeled
        }        

        #endregion

        #region Member variables

        private SnappingEnvironment m_snappingEnvironment;
        private DataSourceCollection m_dataSources;
        private MapLayerCollection m_mapLayers;
        private MapGraphicLayerCollection m_mapGraphicLayers;
        private MapActionCollection m_mapActions;
        private Envelope m_maximumExtent;
        /// <summary>
        /// Set to true in OnHandleCreated and returned by the IsHandleCreated property declared in
        /// this class, which hides the Control property of the same name.
        /// </summary>
        private bool m_handleCreated;

        /// <summary>
        /// Fallback action that receives input only when CurrentMapAction is null and
        /// UseBuiltInNavigation is true; it is not placed in MapActions, so it never shifts
        /// CurrentMapActionIndex.
        /// </summary>
        private MapAction _builtInMapAction = new BuiltInMapAction();

        // indicates whether the built-in map action handles navigation, e.g. mouse operations, zooming, etc.
        private bool _useBuiltInNavigation;
        
        // flag indicating if the maps data loader task shall create its own thread
        private bool _useThreadedDrawing = true;

        // the current map action
        private int _currentMapActionIndex = -1;

        // specifies the flash refresh flag
        private bool _flashRefreshSave;
        // flash file for flashing geometry
        private GeometryFlasher _geometryFlasher;

        // specifies the number of data synchronization processes that are currently running
        private int _synchronizationRefCount;

        // specifies whether native maps should be refreshed if data in a data layer changes
        private bool _useRefreshOnUpdate;

        // specifies the current scale for the map
        private double _scale = -1;

        private bool _useRotatedTextCharacters = true;
        private bool _antialiased;

        // contains the polygon that describes the map view as it is currently visible on the screen
        private Polygon _viewPolygon;

        /// <summary>
        /// Nesting depth of DisableDrawing calls; the native drawing switch changes only on the
        /// 0-to-1 and 1-to-0 transitions, and the counter is reset on handle destruction and
        /// disposal.
        /// </summary>
        private int _drawingDisableCounter;
        /// <summary>
        /// True while a render pass runs, according to the last progress callback; handed to Paint
        /// subscribers through MapPaintEventArgs.
        /// </summary>
        private bool _drawing;
        /// <summary>
        /// Kept in a field so the delegate given to Map_Create stays reachable for the map's
        /// lifetime, because a delegate referenced only from native code can be collected by the
        /// garbage collector; it is also reused for BeginInvoke.
        /// </summary>
        private NativeMethods.MapRenderProgressHandler _renderProgressHandler;

        /// <summary>
        /// Null until a layer initializes the map; a non-null value together with a non-zero native
        /// handle is what IIMap.IsInitialized checks.
        /// </summary>
        private SpatialReference _spatialReference;
        private bool _isValid;
        /// <summary>
        /// Holds 0 or 1 and is read and written through Interlocked in Dispose, so a repeated
        /// Dispose only forwards to the base class.
        /// </summary>
        private int _disposed;
        private double _rotationAngle;
        /// <summary>
        /// Owns the native map handle, which is released and the reference set to null in Dispose.
        /// </summary>
        private NativeMap _nativeMap;

        #endregion

        #region Events

        /// <summary>
        /// Raised once per group of overlapping synchronizations, when the reference count leaves
        /// and returns to zero.
        /// </summary>
        public event EventHandler DataSynchronizationStarted;
        public event EventHandler DataSynchronizationFinished;
        public event EventHandler IsValidChanged;
        public event ListChangedEventHandler MapLayerCollectionChanged;
        public event EventHandler MapGraphicLayerCollectionChanged;
        public event EventHandler CurrentMapActionChanging;
        public event EventHandler CurrentMapActionChanged;
        public event EventHandler ExtentChanged;
        public event EventHandler LayersDrawingStarted;
        public event EventHandler LayersDrawingCompleted;
        public event EventHandler RotationAngleChanged;
        /// <summary>
        /// Hides Control.Paint; having any subscriber here switches OnPaint to the Display-based
        /// path.
        /// </summary>
        public event EventHandler<MapPaintEventArgs> Paint;
        public event EventHandler<MapMouseEventArgs> MouseDown;
        public event EventHandler<MapMouseEventArgs> MouseUp;
        public event EventHandler<MapMouseEventArgs> MouseMove;

        #endregion

        /// <summary>
        /// The native map is created first, then the collections and the flasher, and finally the
        /// managed defaults are pushed into the native map; the progress delegate is stored before
        /// Map_Create so the field keeps the same instance the native side holds.
        /// </summary>
        public Map()
        {
            // Create the native map.
            _renderProgressHandler = OnRenderProgress;

            // A control that is already sited in design mode gets no native map.
            if ((this.Site == null) || (!this.Site.DesignMode))
            {
                _nativeMap = new NativeMap(NativeMethods.Map_Create(_renderProgressHandler));
            }

            // Initialize the member variables.
            _synchronizationRefCount = 0;

            // RefreshOnDataChange is a plain field setter, so no native call happens yet.
            RefreshOnDataChange = true;
            UseRotatedTextCharacters = true;            
            _antialiased = true;

            m_snappingEnvironment = new SnappingEnvironment(this);

            _geometryFlasher = new GeometryFlasher(this);
            _geometryFlasher.FlashingStarted += OnFlashingStarted;
            _geometryFlasher.FlashingStopped += OnFlashingStopped;

            m_dataSources = new DataSourceCollection(this);
            m_mapLayers = new MapLayerCollection((IMap)this);
            m_mapGraphicLayers = new MapGraphicLayerCollection(this);

            m_mapGraphicLayers.ListChanged += new ListChangedEventHandler(OnMapGraphicLayersListChanged);

            m_mapActions = new MapActionCollection(this);

            // Initialize the native map.
            UseThreadedDrawing = true;
            
            // Writing base.BackColor skips the overridden setter with its UI-thread check and
            // native call; the colour reaches the native map in the block below.
            base.BackColor = Color.White;
            Size = new Size(150, 150);

            // These calls mirror the managed defaults: threaded drawing on, drawing enabled to
            // match a disable counter of zero, rotation 0, the white background and antialiasing
            // on.
            if (_nativeMap.Handle != IntPtr.Zero)
            {
                NativeMethods.Map_SetUseThreadedDrawing(_nativeMap.Handle, _useThreadedDrawing);
                NativeMethods.Map_SetDrawingEnabled(_nativeMap.Handle, true);
                NativeMethods.Map_SetRotationAngle(_nativeMap.Handle, ref _rotationAngle);
                NativeMethods.Map_SetBackgroundColor(_nativeMap.Handle, new NativeMethods.CoreColor(BackColor));
                NativeMethods.Map_SetAntialiasedDrawing(_nativeMap.Handle, _antialiased);
            }
            
            // Initialize the map action.
            _builtInMapAction.SetMap(this);
        }

        #region IIMap Methods

        /// <summary>
        /// Returns true only when this call performed the initialization. Once a spatial reference
        /// is set, a later layer is checked against it and widens the maximum extent, returning
        /// false; a layer with a non-equivalent reference throws InvalidSpatialReferenceException.
        /// </summary>
        bool IIMap.InitializeAndValidate(MapLayer spatialData)
        {
            if (((IIMap)this).IsInitialized)
            {
                ValidateSpatialReference(spatialData);
                return false;
            }
            return Initialize(spatialData);
        }
        /// <summary>
        /// Clearing the spatial reference makes IsInitialized false, and setting IsValid false
        /// deactivates the current map action and raises IsValidChanged. A scale of -1 makes the
        /// next Initialize read the scale from the native map instead of pushing one.
        /// </summary>
        void IIMap.Reset()
        {
            IsValid = false;
            _spatialReference = null;
            MaximumExtent = null;

            _rotationAngle = 0.0;
            _scale = -1;

            _synchronizationRefCount = 0;

            if (_nativeMap.Handle == System.IntPtr.Zero)
                return;

            NativeMethods.Map_Reset(_nativeMap.Handle);
            Invalidate();   // this is necessary if Reset() is called manually, e.g. from SimpleMapControl
        }

        /// <summary>
        /// Reference-counts overlapping synchronizations so DataSynchronizationStarted fires only
        /// when the count goes from 0 to 1; calls made while the map is not valid are neither
        /// counted nor reported.
        /// </summary>
        void IIMap.OnDataSynchronizationStarted()
        {
            if (!IsValid)
                return;

            int refCount = Interlocked.Increment(ref _synchronizationRefCount);
            if (refCount > 1)
                return;

            if (DataSynchronizationStarted != null)
                DataSynchronizationStarted(this, EventArgs.Empty);
        }

        /// <summary>
        /// The CompareExchange with equal values acts as an atomic read, so a finish arriving at a
        /// zero count returns instead of driving the count negative. Example: two starts leave 2;
        /// the first finish gives 1 and returns, the second gives 0 and raises
        /// DataSynchronizationFinished.
        /// </summary>
        void IIMap.OnDataSynchronizationFinished()
        {
            if (!IsValid)
                return;

            if (Interlocked.CompareExchange(ref _synchronizationRefCount, 0, 0) == 0)
                return;

            int refCount = Interlocked.Decrement(ref _synchronizationRefCount);
            if (refCount > 0)
                return;

            if (DataSynchronizationFinished != null)
                DataSynchronizationFinished(this, EventArgs.Empty);
        }

        /// <summary>
        /// Redraws only the sending layer, and only when the changed extent overlaps the visible
        /// rotated extent. A call from another thread is posted to the UI thread with the same
        /// arguments and this invocation returns at once.
        /// </summary>
        void IIMap.OnMapLayerDataChanged(object sender, DataChangedEventArgs args)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new EventHandler<DataChangedEventArgs>(((IIMap)this).OnMapLayerDataChanged), new object[] { sender, args });
                return;
            }

            if ((args == null) || (!RefreshOnDataChange))
                return;

            // Null while the map is not initialized, which ends the handler.
            Envelope visibleExtent = GetRotatedExtent();
            if (visibleExtent == null)
                return;

            if (!visibleExtent.Intersects(args.Extent))
                return;

            MapLayer layer = sender as MapLayer;
            if (layer == null)
                return;

            if (_nativeMap.Handle != IntPtr.Zero)
            {
                // Partial status with the layer's native handle restricts the native redraw to
                // that one layer; no envelope is given.
                NativeMethods.Map_Redraw(_nativeMap.Handle, RenderStatus.Partial, (IntPtr)layer.NativeHandle, null);
            }
        }

        /// <summary>
        /// Packs red into the low byte, green into bits 8 to 15 and blue into bits 16 to 23,
        /// dropping alpha. Example: R 0x12, G 0x34, B 0x56 gives 0x563412.
        /// </summary>
        internal static int TranslateColor(Color color)
        {
            return Convert.ToInt32(color.R) | (Convert.ToInt32(color.G) << 8) | (Convert.ToInt32(color.B) << 16);
        }

        /// <summary>
        /// Always returns true; with no native map there is nothing to cancel.
        /// </summary>
        bool IIMap.StopDrawing()
        {
            if (_nativeMap.Handle == IntPtr.Zero)
                return true;

            NativeMethods.Map_CancelDrawing(_nativeMap.Handle);
            return true;
        }

        /// <summary>
        /// A null layer cancels all drawing; otherwise the layer's position in MapLayers is passed
        /// to the conditional native cancel, whose result is returned.
        /// </summary>
        bool IIMap.StopDrawing(MapLayer layer)
        {
            if (layer == null)
                return ((IIMap)this).StopDrawing();

            if (_nativeMap.Handle == IntPtr.Zero)
                return true;

            return NativeMethods.Map_CancelDrawingConditional(_nativeMap.Handle, MapLayers.IndexOf(layer));
        }

        #endregion

        #region IIMap Properties

        NativeMapHandle IIMap.NativeMap
        {
            get { return _nativeMap; }
        }

        #endregion

        #region IIMap

        #region Event Handlers

        /// <summary>
        /// Keeps the index on the same action after MapActions changes; the index is changed
        /// through the property so the Changing and Changed events and the activation logic run.
        /// </summary>
        internal void OnMapActionsListChanged(ListChangedType changeType, int index)
        {            
            // if the current map action is no longer valid because we removed it from the collection, 
            // we need to reset the index or decrement it
            switch (changeType)
            {
                case ListChangedType.ItemAdded:
                    
                    // if the current map action index is empty the add item becomes the current action
                    if (CurrentMapActionIndex < 0)
                        CurrentMapActionIndex = 0;

                    break;

                case ListChangedType.ItemDeleted:

                    // if the collection is empty the current map action index should be empty as well
                    if (MapActions.Count == 0 && CurrentMapActionIndex != -1)
                        CurrentMapActionIndex = -1;

                    // when a map action is deleted from the fromt the current map action index we need to decrement the index
                    if (index < CurrentMapActionIndex)
                        CurrentMapActionIndex--;

                    break;

                case ListChangedType.Reset:

                    // After a reset the collection contents are unknown, so no action stays
                    // current.
                    CurrentMapActionIndex = -1; 
               
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Unlike map layer changes, graphic layer changes are not gated by RefreshOnDataChange,
        /// and the redraw is limited to the changed extent converted to client pixels instead of to
        /// one layer. The null check comes before marshalling, so null arguments are never posted.
        /// </summary>
        internal void OnMapGraphicLayerDataChanged(object sender, DataChangedEventArgs args)
        {
            if (args == null)
                return;

            if (InvokeRequired)
            {
                BeginInvoke(new EventHandler<DataChangedEventArgs>(OnMapGraphicLayerDataChanged), new object[] { sender, args });
                return;
            }

            Envelope visibleExtent = GetRotatedExtent();
            if (visibleExtent == null)
                return;

            if (!visibleExtent.Intersects(args.Extent))
                return;

            if (_nativeMap.Handle != IntPtr.Zero)
            {
                NativeMethods.Map_Redraw(_nativeMap.Handle, RenderStatus.Layers, IntPtr.Zero, new CoreEnvelope(ToClient(args.Extent)));
            }
        }

        /// <summary>
        /// Copies the display's whole client area to the top-left of the control's window through a
        /// device context taken from the window handle and released afterwards.
        /// </summary>
        internal void OutputDisplayObject(Display display)
        {
            IntPtr hdc = WindowsApi.GetDC(Handle);
            WindowsApi.BitBlt(hdc, 0, 0, display.ClientRectangle.Width, display.ClientRectangle.Height, display.Handle, 0, 0, 0x00CC0020u);
            WindowsApi.ReleaseDC(Handle, hdc);
        }

        /// <summary>
        /// Requests a full redraw with neither a layer nor an area restriction.
        /// </summary>
        void IIMap.OnMapLayerVisibilityChanged()
        {
            if (_nativeMap.Handle != IntPtr.Zero)
            {
                NativeMethods.Map_Redraw(_nativeMap.Handle, RenderStatus.None, IntPtr.Zero, null);
            }
        }

        /// <summary>
        /// Redraws first, then enables native optimized redraw only when every layer supports
        /// partial redraw; one layer without it turns the option off, and an empty collection
        /// leaves it on. The finally block raises MapLayerCollectionChanged even when the map is
        /// not valid and the method returns early.
        /// </summary>
        void IIMap.OnMapLayerListChanged(ListChangedEventArgs e)
        {
            ((IIMap)this).OnMapLayerVisibilityChanged();
            try
            {
                if (!IsValid)
                    return;

                bool supportsPartialRedraw = true;
                foreach (MapLayer layer in MapLayers)
                {
                    if (!layer.SupportPartialRedraw)
                    {
                        supportsPartialRedraw = false;
                        break;
                    }
                }

                if (_nativeMap.Handle != IntPtr.Zero)
                {
                    NativeMethods.Map_SetOptimizedRedraw(_nativeMap.Handle, supportsPartialRedraw);
                }
            }
            finally
            {
                OnMapLayerCollectionChanged(e);
            }            
        }

        /// <summary>
        /// Common end point of scale, pan, extent and resize changes: flashing stops, the cached
        /// scale is read back from the native map, the cached view polygon is dropped so
        /// GetViewExtent rebuilds it, and ExtentChanged is raised only once the map is initialized.
        /// </summary>
        void IIMap.OnExtentChanged()
        {
            // stop flashing if the map action supports it (like zooming or panning around)
            _geometryFlasher.StopFlashing();
            
            // if the scale has changed we have to notify the client
            if (_nativeMap.Handle != System.IntPtr.Zero)
            {
                NativeMethods.Map_QueryScale(_nativeMap.Handle, ref _scale);
            }

            _viewPolygon = null;

            if ((ExtentChanged != null) && (((IIMap)this).IsInitialized))
                ExtentChanged(this, EventArgs.Empty);
        }

        #endregion

        /// <summary>
        /// Returns Size.Empty without a native map; otherwise the native map fills in its image
        /// size.
        /// </summary>
        internal Size GetImageSize()
        {
            Size imageSize = Size.Empty;
            if (_nativeMap.Handle != System.IntPtr.Zero)
            {
                NativeMethods.Map_QuerySize(_nativeMap.Handle, ref imageSize);                
            }

            return imageSize;
        }

        #endregion

        #region Map Properties

        public bool IsHandleCreated
        {
            get { return m_handleCreated; }
        }
        
        public SnappingEnvironment SnappingEnvironment
        {
            get { return m_snappingEnvironment; }
            private set { m_snappingEnvironment = value; }
        }

        /// <summary>
        /// Toggling also sets the built-in action's Active flag; the input handlers set it back to
        /// true each time they route an event to it.
        /// </summary>
        [DefaultValue(false)]
        public bool UseBuiltInNavigation
        {
            get { return _useBuiltInNavigation; }
            set
            {
                if (value == _useBuiltInNavigation)
                    return;

                _useBuiltInNavigation = value;
                _builtInMapAction.Active = _useBuiltInNavigation;
            }
        }
        /// <summary>
        /// The equality check comes before the thread check, so an off-thread call with an
        /// unchanged colour does not throw.
        /// </summary>
        public override Color BackColor
        {
            get { return base.BackColor; }
            set
            {
                if (BackColor == value)
                    return;

                if (InvokeRequired)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

                base.BackColor = value;

                if (_nativeMap.Handle != System.IntPtr.Zero)
                {
                    NativeMethods.Map_SetBackgroundColor(_nativeMap.Handle, new NativeMethods.CoreColor(value));
                }
            }
        }
        /// <summary>
        /// Accepts -1 for no action up to MapActions.Count - 1 and throws
        /// ArgumentOutOfRangeException otherwise. Changing is raised while the old action is still
        /// current; then the old action is deactivated, the index switched, the new action
        /// activated only if the map is valid, and Changed raised. Setting the same index does
        /// nothing.
        /// </summary>
        public int CurrentMapActionIndex
        {
            get
            {
                return _currentMapActionIndex;
            }
            set
            {
                if (value == _currentMapActionIndex)
                    return;

                if ((value < -1) || (value >= MapActions.Count))
                    throw new ArgumentOutOfRangeException("value");

                if (CurrentMapActionChanging != null)
                    CurrentMapActionChanging(this, EventArgs.Empty);

                if (CurrentMapAction != null)
                {
                    CurrentMapAction.Active = false;
                }
                
                _currentMapActionIndex = value;

                if (CurrentMapAction != null)
                {
                    CurrentMapAction.Active = IsValid;
                }

                if (CurrentMapActionChanged != null)
                    CurrentMapActionChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// The getter returns null for any index outside the collection. The setter clears the
        /// selection for null, throws InvalidOperationException for an action attached to another
        /// map, and appends an action not yet in MapActions before selecting it by its index.
        /// </summary>
        public MapAction CurrentMapAction
        {
            get
            {
                if ((_currentMapActionIndex < 0) || (_currentMapActionIndex >= MapActions.Count))
                    return null;

                return MapActions[_currentMapActionIndex];
            }
            set
            {
                if (value == null)
                {
                    CurrentMapActionIndex = -1;
                    return;
                }

                if ((value != null) && (value.Map != null) && (value.Map != this))
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_MapActionAlreadyAttachedToMap);

                int index = MapActions.IndexOf(value);
                if (index < 0)
                {
                    MapActions.Add(value);
                    index = MapActions.IndexOf(value); 
                }

                CurrentMapActionIndex = index;
            }
        }
        
        public SpatialReference SpatialReference
        {
            get { return _spatialReference; }
        }
        
        /// <summary>
        /// Null until the map has a spatial reference.
        /// </summary>
        public Unit Unit
        {
            get
            {
                return _spatialReference != null ? _spatialReference.Unit : null;
            }
        }
        public DataSourceCollection DataSources
        {
            get { return m_dataSources; }
            private set { m_dataSources = value; }
        }

        /// <summary>
        /// On a change, the current map action is activated or deactivated to match before
        /// IsValidChanged is raised; Initialize sets it true and IIMap.Reset sets it false.
        /// </summary>
        public bool IsValid
        {
            get { return _isValid; }
            private set
            {
                if (_isValid == value) 
                    return;
                
                _isValid = value;
                if (CurrentMapAction != null)
                {
                    CurrentMapAction.Active = _isValid;
                }

                OnIsValidChanged();
            }
        }
        
        public MapLayerCollection MapLayers
        {
            get { return m_mapLayers; }
            private set { m_mapLayers = value; }
        }
        public MapGraphicLayerCollection MapGraphicLayers
        {
            get { return m_mapGraphicLayers; }
            private set { m_mapGraphicLayers = value; }
        }
        public MapActionCollection MapActions
        {
            get { return m_mapActions; }
            private set { m_mapActions = value; }
        }
        /// <summary>
        /// Stores the angle, passes it by reference to the native map, stops flashing and raises
        /// RotationAngleChanged; GetViewExtent treats it as degrees by multiplying by PI / 180.
        /// </summary>
        public double RotationAngle
        {
            get { return _rotationAngle; }
            set
            {
                if (value == _rotationAngle)
                    return;

                if (InvokeRequired)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

                _rotationAngle = value;

                if (_nativeMap.Handle != System.IntPtr.Zero)
                {
                    NativeMethods.Map_SetRotationAngle(_nativeMap.Handle, ref _rotationAngle);
                }

                OnRotationAngleChanged();
            }
        }
        /// <summary>
        /// After being pushed to the native map, the scale is re-read in OnExtentChanged when a
        /// native map exists, so the stored value becomes whatever the native side reports. A value
        /// of -1 marks an unknown scale before initialization.
        /// </summary>
        public double Scale
        {
            get { return _scale; }
            set
            {
                if (value == _scale)
                    return;

                if (InvokeRequired)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

                _scale = value;

                if (_nativeMap.Handle != System.IntPtr.Zero)
                {
                    NativeMethods.Map_SetScale(_nativeMap.Handle, ref _scale);
                }

                ((IIMap)this).OnExtentChanged();
            }
            
        }
        public Envelope MaximumExtent
        {
            get { return m_maximumExtent; }
            private set { m_maximumExtent = value; }
        }

        /// <summary>
        /// Undoes one DisableDrawing call and returns the remaining depth; native drawing is
        /// switched back on only when the last outstanding disable is released. Example: two
        /// disables give 2; the first enable returns 1 with drawing still off, the second switches
        /// it on and returns 0. A call at depth 0 returns 0 and changes nothing.
        /// </summary>
        public int EnableDrawing()
        {
            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            if (_nativeMap.Handle == System.IntPtr.Zero)
                return 0;

            if (_drawingDisableCounter == 0)
                return 0;

            if (_drawingDisableCounter == 1)
                NativeMethods.Map_SetDrawingEnabled(_nativeMap.Handle, true);

            return --_drawingDisableCounter;
        }

        /// <summary>
        /// Switches native drawing off on the first call only and returns the new depth; unlike
        /// EnableDrawing it has no UI-thread check.
        /// </summary>
        public int DisableDrawing()
        {
            if (_nativeMap.Handle == System.IntPtr.Zero)
                return 0;
            
            if (_drawingDisableCounter == 0)
                NativeMethods.Map_SetDrawingEnabled(_nativeMap.Handle, false);

            return ++_drawingDisableCounter;
        }

        /// <summary>
        /// Based only on the managed counter, so it reads true when there is no native map.
        /// </summary>
        public bool DrawingEnabled
        {
            get { return (_drawingDisableCounter == 0); }
        }

        public bool UseThreadedDrawing
        {
            get
            {
                return _useThreadedDrawing;
            }
            set
            {
                if (_useThreadedDrawing == value)
                    return;

                if (InvokeRequired)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

                _useThreadedDrawing = value;

                if (_nativeMap.Handle != System.IntPtr.Zero)
                {
                    NativeMethods.Map_SetUseThreadedDrawing(_nativeMap.Handle, _useThreadedDrawing);
                }
            }
        }

        [Obsolete]
        public bool UseRotatedTextCharacters
        {
            get
            {
                return _useRotatedTextCharacters;
            }
            set
            {
            	_useRotatedTextCharacters = value;
            }
        }

        /// <summary>
        /// A change triggers Refresh, a full native redraw, so the map is redrawn with the new
        /// setting.
        /// </summary>
        public bool UseAntialiasedDrawing
        {
            get
            {
                return _antialiased;
            }
            set
            {
                if (_antialiased == value)
                    return;

                if (InvokeRequired)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

                _antialiased = value;
                
                if (_nativeMap.Handle != System.IntPtr.Zero)
                {
                    NativeMethods.Map_SetAntialiasedDrawing(_nativeMap.Handle, _antialiased);
                }

                Refresh();
            }
        }

        /// <summary>
        /// Gates redraws for map layer data changes in IIMap.OnMapLayerDataChanged; geometry
        /// flashing sets it false and restores it afterwards.
        /// </summary>
        public bool RefreshOnDataChange
        {
            get { return _useRefreshOnUpdate; }
            set { _useRefreshOnUpdate = value; }
        }

        /// <summary>
        /// Fixed at 96 in design mode; otherwise read from the native library.
        /// </summary>
        public int Dpi
        {
            get
            {
                if (Site != null && Site.DesignMode)
                    return 96;

                return NativeMethods.GetDPI();
            }
        }

        /// <summary>
        /// Use the <see cref="SuspendOnPaint"/> property instead. 
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [Obsolete("Use SuspendOnPaint")]
        public bool SuspendDrawing
        {
            get { return SuspendOnPaint; }
            set { SuspendOnPaint = value; }
        }

        /// <summary>
        /// When true, OnPaint returns at once and paints nothing, not even the placeholder text.
        /// </summary>
        public bool SuspendOnPaint { get; set; }

        /// <summary>
        /// Hides Control.DesignMode for code that reaches it through a Map reference, which always
        /// sees false.
        /// </summary>
        internal new bool DesignMode
        {
            get { return false; }
        }

        #endregion

        #region IIMap Properties

        /// <summary>
        /// Requires both a spatial reference and a native map; while false, view and conversion
        /// methods return null, empty values or sentinels such as NaN and -1.
        /// </summary>
        bool IIMap.IsInitialized
        {
            get { return (_spatialReference != null) && (_nativeMap.Handle != IntPtr.Zero); }
        }

        int IIMap.ControlWidth 
        {
            get { return ClientSize.Width; }
        }

        int IIMap.ControlHeight 
        {
            get { return ClientSize.Height; }
        }

        #endregion

        #region Private UI Methods

        /// <summary>
        /// Layers without a spatial reference are accepted with no check; a non-equivalent
        /// reference throws. The maximum extent is united with the layer's extent and sent to the
        /// native map through SetFullExtent.
        /// </summary>
        private void ValidateSpatialReference(ISpatialData2 spatialData)
        {
            if ((spatialData == null) || (spatialData.SpatialReference == null))
                return;

            if (!spatialData.SpatialReference.EquivalentTo(SpatialReference))
                throw new InvalidSpatialReferenceException(Properties.Resources.InvalidOperationException_MapSpatialReferenceMismatch);

            // Make sure maximum descriptive extent is set.
            MaximumExtent.Union(spatialData.GetMaximumExtent());
            SetFullExtent(MaximumExtent);
        }

        /// <summary>
        /// Adopts the layer's spatial reference, maximum extent and initial extent and pushes them,
        /// with the unit-to-inch factor, to the native map. A scale set before initialization
        /// (greater than 0) is applied; otherwise the native scale is read back. Any exception
        /// clears the spatial reference so the map stays uninitialized, and is rethrown. A null
        /// layer or one without a spatial reference returns false unchanged.
        /// </summary>
        bool Initialize(ISpatialData2 spatialData)
        {
            if (spatialData == null)
                return false;

            if (spatialData.SpatialReference == null)
                return false;

            try
            {
                // maximum extent is passed to the map renderer
                MaximumExtent = spatialData.GetMaximumExtent();

                // as the spatial reference is passed by a layer, this is the point where
                // the spatial reference is validated
                _spatialReference = spatialData.SpatialReference;

                double inchUnitFactor = _spatialReference.Unit.InchUnitFactor;

                // notify native map of spatial reference properties
                NativeMethods.Map_SetFullExtent(_nativeMap.Handle, MaximumExtent);
                NativeMethods.Map_SetInchUnitFactor(_nativeMap.Handle, ref inchUnitFactor);

                // now set initial extent
                NativeMethods.Map_SetCurrentExtent(_nativeMap.Handle, spatialData.GetInitialExtent());

                if (_scale > 0)
                    NativeMethods.Map_SetScale(_nativeMap.Handle, ref _scale);
                else
                    NativeMethods.Map_QueryScale(_nativeMap.Handle, ref _scale);

                IsValid = true;
            }
            catch (Exception)
            {
                _spatialReference = null;
                throw;
            }
            
            return true;
        }

        /// <summary>
        /// Copies only the invalidated clip rectangle from the display to the same position in the
        /// paint device context.
        /// </summary>
        static void OutputDisplayObject(Display display, PaintEventArgs paintEventArgs)
        {
            IntPtr hdc = paintEventArgs.Graphics.GetHdc();
            WindowsApi.BitBlt(hdc, paintEventArgs.ClipRectangle.Left, paintEventArgs.ClipRectangle.Top, paintEventArgs.ClipRectangle.Width, paintEventArgs.ClipRectangle.Height, display.Handle, paintEventArgs.ClipRectangle.Left, paintEventArgs.ClipRectangle.Top, 0x00CC0020u);
            paintEventArgs.Graphics.ReleaseHdc(hdc);
        }

        #endregion

        #region UI Events

        /// <summary>
        /// Raises the map-specific Paint event declared in this class.
        /// </summary>
        void OnPaint(MapPaintEventArgs e)
        {
            if (Paint != null)
                Paint(this, e);
        }

        void OnMapGraphicLayersListChanged(object sender, ListChangedEventArgs e)
        {
            OnMapGraphicLayerCollectionChanged();
        }

        void OnMapLayerCollectionChanged(ListChangedEventArgs e)
        {
            if (MapLayerCollectionChanged != null)
                MapLayerCollectionChanged(this, e);
        }
        #endregion

        void OnMapGraphicLayerCollectionChanged()
        {
            if (MapGraphicLayerCollectionChanged != null)
                MapGraphicLayerCollectionChanged(this, EventArgs.Empty);
        }

        void OnLayersDrawingStarted()
        {
            if (LayersDrawingStarted != null)
                LayersDrawingStarted(this, EventArgs.Empty);
        }
        void OnLayersDrawingCompleted()
        {
            if (LayersDrawingCompleted != null)
                LayersDrawingCompleted(this, EventArgs.Empty);
        }

        void OnRotationAngleChanged()
        {
            // stop flashing if the map action supports it (like zooming or panning around)
            _geometryFlasher.StopFlashing();

            if (RotationAngleChanged != null)
                RotationAngleChanged(this, EventArgs.Empty);
        }

        void OnIsValidChanged()
        {
            if (IsValidChanged != null)
                IsValidChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// Remembers RefreshOnDataChange and turns it off for the duration of a flash, so layer
        /// data changes trigger no redraws then; OnFlashingStopped restores the remembered value.
        /// </summary>
        void OnFlashingStarted(object sender, EventArgs eventArgs)
        {
            _flashRefreshSave = RefreshOnDataChange;
            RefreshOnDataChange = false;
        }

        void OnFlashingStopped(object sender, EventArgs eventArgs)
        {
            RefreshOnDataChange = _flashRefreshSave;
        }

        /// <summary>
        /// Called by the native renderer, possibly from its drawing thread; it re-posts itself to
        /// the UI thread with a new CoreEnvelope built from the argument. Processing only raises
        /// LayersDrawingStarted. Any other value updates _drawing, invalidates the reported
        /// rectangle when the native map asks for a repaint, and raises LayersDrawingCompleted once
        /// the value reaches Finished or above.
        /// </summary>
        private void OnRenderProgress(int layerIndex, CoreEnvelope updateRect)
        {
            if (InvokeRequired)
            {
                BeginInvoke(_renderProgressHandler, new object[] { layerIndex, new CoreEnvelope(updateRect) });
                return;
            }

            if ((int)RenderProgress.Processing == layerIndex)
            {
                OnLayersDrawingStarted();
                return;
            }

            _drawing = (layerIndex < (int)RenderProgress.Finished); // everything after finshed is canceled drawing
            if (NativeMethods.Map_GetRepaint(_nativeMap.Handle))
            {
                Invalidate(new Rectangle(updateRect.MinX, updateRect.MinY, updateRect.Width, updateRect.Height));
                // With threaded drawing the invalidated area is painted synchronously with Update,
                // so progress appears while the pass continues.
                if (UseThreadedDrawing)
                    Update();
            }

            if (!_drawing)
                OnLayersDrawingCompleted();
        }

        #region Public Properties

        /// <summary>
        /// Null until initialized; the extent itself is read from the native map.
        /// </summary>
        public Envelope GetExtent()
        {
            if (!((IIMap)this).IsInitialized)
                return null;

            return _nativeMap.GetExtent();
        }

        // dx, dy in screen units
        public void Pan(int dx, int dy)
        {
            // The initialization check comes before the thread check, so an off-thread call on an
            // uninitialized map returns silently. A true native result means the view moved and
            // extent listeners are notified; false only invalidates the control.
            if ((!((IIMap)this).IsInitialized) || (dx == 0 && dy == 0))
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            if (NativeMethods.Map_Pan(_nativeMap.Handle, dx, dy))
                ((IIMap)this).OnExtentChanged();
            else
                Invalidate();
        }

        /// <summary>
        /// A null extent is rejected only after the initialization check, so an uninitialized map
        /// ignores even null.
        /// </summary>
        public void SetExtent(Envelope extent)
        {
            if (!((IIMap)this).IsInitialized)
                return;

            if (extent == null)
                throw new ArgumentNullException("extent");

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            if (NativeMethods.Map_SetCurrentExtent(_nativeMap.Handle, extent))
                ((IIMap)this).OnExtentChanged();
            else
                Invalidate();
        }

        /// <summary>
        /// Taken from the layer collection rather than from MaximumExtent, so it can differ from
        /// the extent given to SetFullExtent.
        /// </summary>
        public Envelope GetFullExtent()
        {
            if (MapLayers == null)
                return null;

            return MapLayers.FullExtent;
        }

        /// <summary>
        /// Replaces MaximumExtent and sends it to the native map; no extent-changed notification
        /// follows.
        /// </summary>
        public void SetFullExtent(Envelope extent)
        {
            if (!((IIMap)this).IsInitialized)
                return;

            if (extent == null)
                throw new ArgumentNullException("extent");

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            MaximumExtent = extent;
            NativeMethods.Map_SetFullExtent(_nativeMap.Handle, MaximumExtent);
        }

        /// <summary>
        /// Builds and caches the visible area as a polygon whose corners are the current extent's
        /// corners rotated about its centre; OnExtentChanged clears the cache. It needs an
        /// initialized map, because GetExtent returns null otherwise. Example: at 90 degrees sin is
        /// 1 and cos is 0, so a corner 10 units right of the centre lands 10 units above it, plus
        /// the 0.5 added to each coordinate.
        /// </summary>
        public Polygon GetViewExtent()
        {
            if (_viewPolygon == null)
            {
                Envelope mapExtent = GetExtent();

                CoordinateCollection coordinates = mapExtent.GetCoordinateCollection();

                // Local copy in degrees that shadows the field; the conversion to radians below
                // leaves the field untouched.
                double _rotationAngle = RotationAngle;
                if (_rotationAngle != 0)
                {
                    Coordinate center = mapExtent.GetCenter();

                    _rotationAngle *= Math.PI / 180;
                    double sin = Math.Sin(_rotationAngle);
                    double cos = Math.Cos(_rotationAngle);

                    for (int i = 0; i < coordinates.Count; i++)
                    {
                        double dx = coordinates[i].X - center.X;
                        double dy = coordinates[i].Y - center.Y;

                        coordinates[i].X = cos * dx - sin * dy + 0.5 + center.X;
                        coordinates[i].Y = cos * dy + sin * dx + 0.5 + center.Y;
                    }
                }

                _viewPolygon = new Polygon(coordinates);
            }

            return _viewPolygon;
        }

        /// <summary>
        /// Unlike GetExtent, a new envelope is filled by the native map with the bounds of the
        /// rotated view; the data-change handlers use it to test whether a change is visible.
        /// </summary>
        public Envelope GetRotatedExtent()
        {
            if (!((IIMap)this).IsInitialized)
                return null;

            Envelope rotatedExtent = new Envelope();
            NativeMethods.Map_QueryRotatedExtent(_nativeMap.Handle, rotatedExtent);

            return rotatedExtent;
        }

        Envelope IMap.Extent
        {
            get { return GetExtent(); }
            set { SetExtent(value); }
        }

        Envelope IMap.FullExtent
        {
            get { return GetFullExtent(); }
            set { SetFullExtent(value); }
        }

        Envelope IMap.RotatedExtent
        {
            get { return GetRotatedExtent(); }
        }

        /// <summary>
        /// This map repaints its whole client area from the offscreen image.
        /// </summary>
        Rectangle[] IMap.GetRedrawRectangles()
        {
            return new Rectangle[] { ClientRectangle };
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Wraps the single geometry in a one-element array and forwards to the array overload.
        /// </summary>
        public void FlashGeometry(Pen pen, SolidBrush brush, int pointSize, int delay, int count, IGeometry geometry)
        {
            IGeometry[] geometryArray = new Geometry[1];
            geometryArray[0] = geometry;

            FlashGeometry(pen, brush, pointSize, delay, count, geometryArray);
        }

        /// <summary>
        /// Flashing is delegated to the GeometryFlasher, whose start and stop events suspend and
        /// restore RefreshOnDataChange.
        /// </summary>
        public void FlashGeometry(Pen pen, SolidBrush brush, int pointSize, int delay, int count, IGeometry[] geometryArray)
        {
            _geometryFlasher.Flash(pen, brush, pointSize, delay, count, geometryArray);
        }

        /// <summary>
        /// Draws the native offscreen image straight onto the window at the given offset, outside
        /// the paint cycle; nothing is drawn when no device context is obtained.
        /// </summary>
        public void OffsetBackgroundImage(int xOffset, int yOffset)
        {
            if (_nativeMap.Handle == IntPtr.Zero)
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            IntPtr hdc = WindowsApi.GetDC(Handle);
            if (hdc == IntPtr.Zero)
                return;

            // render into the requested point
            Point pt = new Point(xOffset, yOffset);
            NativeMethods.Map_DrawOffscreenImage(_nativeMap.Handle, hdc, ref pt, null);

            WindowsApi.ReleaseDC(Handle, hdc);
        }

        /// <summary>
        /// Keeps the current extent's size, moves its centre to the location, and applies it
        /// through SetExtent so the extent-change path runs.
        /// </summary>
        public void CenterAt(Coordinate location)
        {
            if (location == null)
                return;

            if (!((IIMap)this).IsInitialized)
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            Envelope mapExtent = GetExtent();
            mapExtent.CenterAt(location.X, location.Y);

            SetExtent(mapExtent);
        }

        public Coordinate ToMap(int x, int y)
        {
            Point pt = new Point(x, y);
            return ToMap(pt);
        }

        /// <summary>
        /// Screen-to-map conversions return null, or NaN for distances, while the map is
        /// uninitialized.
        /// </summary>
        public Coordinate ToMap(Point screenPoint)
        {
            if (!((IIMap)this).IsInitialized)
                return null;

            return _nativeMap.ToMap(screenPoint);
        }

        public Envelope ToMap(Rectangle screenExtent)
        {
            if (!((IIMap)this).IsInitialized)
                return null;

            return _nativeMap.ToMap(screenExtent);
        }

        public double ToMap(int screenDistance)
        {
            if (!((IIMap)this).IsInitialized)
                return double.NaN;

            return _nativeMap.ToMap(screenDistance);
        }

        /// <summary>
        /// Returns Point.Empty for a null or empty coordinate or an uninitialized map, which cannot
        /// be told apart from a real result at 0,0.
        /// </summary>
        public Point ToClient(Coordinate mapCoordinate)
        {
            if (mapCoordinate == null || mapCoordinate.IsEmpty || !((IIMap)this).IsInitialized)
                return Point.Empty;

            double x = mapCoordinate.X;
            double y = mapCoordinate.Y;

            return _nativeMap.ToClient(x, y);
        }

        /// <summary>
        /// Unlike the coordinate overload, a null extent throws, while an empty extent or an
        /// uninitialized map yields Rectangle.Empty.
        /// </summary>
        public Rectangle ToClient(Envelope extent)
        {
            if (extent == null)
                throw new ArgumentNullException("extent");

            if (!((IIMap)this).IsInitialized || extent.IsEmpty)
                return Rectangle.Empty;

            return _nativeMap.ToClient(extent);
        }

        /// <summary>
        /// -1 signals an uninitialized map.
        /// </summary>
        public int ToClient(double mapDistance)
        {
            if (!((IIMap)this).IsInitialized)
                return -1;

            return _nativeMap.ToClient(mapDistance);
        }

        /// <summary>
        /// Instead of invalidating and painting synchronously like Control.Refresh, this asks the
        /// native map for a full redraw; the window repaints as render progress arrives.
        /// </summary>
        public override void Refresh()
        {
            if (_nativeMap.Handle == IntPtr.Zero)
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            NativeMethods.Map_Redraw(_nativeMap.Handle, RenderStatus.None, IntPtr.Zero, null);
        }

        /// <summary>
        /// Ignored while the map is not valid; a null or empty envelope invalidates the whole
        /// control, any other only its client rectangle.
        /// </summary>
        public void Invalidate(Envelope envelope)
        {
            if (!IsValid)
                return;

            if (InvokeRequired)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvokeRequired);

            if (envelope == null || envelope.IsEmpty)
            {
                Invalidate();
                return;
            }

            Rectangle rect = ToClient(envelope);
            Invalidate(rect);
        }

        // the client has to release the image ref
        public MapImage GetMapImage()
        {
            // Returns null without a native map or when the copy fails; the native handle is
            // released once the MapImage has been built from it.
            if (_nativeMap.Handle == IntPtr.Zero)
                return null;

            IntPtr hImage = NativeMethods.Map_CreateImageCopy(_nativeMap.Handle, null, true);
            if (IntPtr.Zero == hImage)
                return null;

            MapImage image = new MapImage(hImage);
            NativeMethods.Image_Release(hImage);

            return image;
        }

        // the client has to release the image ref
        public MapImage GetMapImage(Rectangle rect)
        {
            if (_nativeMap.Handle == IntPtr.Zero)
                return null;

            // Same as the parameterless overload, limited to the given client rectangle.
            IntPtr hImage = NativeMethods.Map_CreateImageCopy(_nativeMap.Handle, new CoreEnvelope(rect), true);
            if (IntPtr.Zero == hImage)
                return null;

            MapImage image = new MapImage(hImage);
            NativeMethods.Image_Release(hImage);
            
            return image;
        }

        /// <summary>
        /// Returns the pointer from Map_GetDrawingCanceledRef, or IntPtr.Zero without a native map.
        /// </summary>
        public IntPtr GetMapDrawingCancelReference()
        {
            if (_nativeMap.Handle == IntPtr.Zero)
                return IntPtr.Zero;

            return NativeMethods.Map_GetDrawingCanceledRef(_nativeMap.Handle);
        }

        #endregion

        #region Overridden Methods
        protected override void OnHandleCreated(EventArgs eventArgs)
        {
            m_handleCreated = true;
            base.OnHandleCreated(eventArgs);
        }

        /// <summary>
        /// A repeated call finds _disposed at 1 and only calls base.Dispose. Flasher teardown, the
        /// drawing switch and clearing the layers happen only when disposing is true; the native
        /// map is released in both cases, and base.Dispose runs through the finally block either
        /// way.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (Interlocked.CompareExchange(ref _disposed, 1, 1) == 1)
            {
                base.Dispose(disposing);
                return;
            }

            try
            {
                if (disposing)
                {
                    if (_geometryFlasher != null)
                    {
                        _geometryFlasher.FlashingStarted -= OnFlashingStarted;
                        _geometryFlasher.FlashingStopped -= OnFlashingStopped;
                        _geometryFlasher.Dispose();
                        _geometryFlasher = null;
                    }
                    
                    // if drawing is disabled we need to reset it
                    NativeMethods.Map_SetDrawingEnabled(_nativeMap.Handle, false);
                    _drawingDisableCounter = 0;
                    
                    if (MapLayers != null)
                    {                        
                        // Layers are cleared while the native map still exists, before it is
                        // released below.
                        MapLayers.Clear();
                    }
                }

                if (_nativeMap.Handle != IntPtr.Zero)
                {
                    NativeMethods.Map_Release(_nativeMap.Handle);
                    _nativeMap = null;
                }

                // Marked only after the steps above succeed; an exception leaves it at 0, so a
                // later Dispose runs the cleanup again.
                Interlocked.Exchange(ref _disposed, 1);
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Passes the new client size to the native map; a true result means the view changed and
        /// runs the extent-change path, which re-reads the scale and drops the cached view polygon.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);

            if (_nativeMap.Handle != IntPtr.Zero)
            {
                Size size = ClientSize;
     
                if (NativeMethods.Map_SetSize(_nativeMap.Handle, ref size))
                {
                    ((IIMap)this).OnExtentChanged();
                }
            }
        }

        /// <summary>
        /// Uninitialized maps draw placeholder text, the site name in the designer or Text
        /// otherwise, and raise Paint with a plain Graphics. Initialized maps with Paint
        /// subscribers render through a Display that subscribers draw on before it is copied to the
        /// clip rectangle; without subscribers the native offscreen image is drawn directly into
        /// the clip rectangle.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            if (SuspendOnPaint)
                return;

            if (!((IIMap)this).IsInitialized)
            {
                StringFormat stringFormat = new StringFormat();
                stringFormat.Alignment = StringAlignment.Center;
                stringFormat.LineAlignment = StringAlignment.Center;

                // This is just for the purpose of rendering something in the Forms designer when checking
                // for Site to be available - which means only happens at DesignTime inside the IDE
                string text;
                if (Site != null)
                    text = string.Format(CultureInfo.InvariantCulture, "ESRI ArcGIS Mobile\n\r{0}", Site.Name);
                else
                    text = Text;
                
                if (!string.IsNullOrEmpty(text))
                    e.Graphics.DrawString(text, Font, new SolidBrush(ForeColor), ClientRectangle, stringFormat);

                // Passes false where the initialized path passes _drawing.
                OnPaint(new MapPaintEventArgs(e.Graphics, e.ClipRectangle, false));
            }
            else
            {
                // implicitly support code written for our Windows Mobile product
                if (Paint != null)
                {
                    // The Display is disposed only after its content has been copied to the
                    // window.
                    using (Display display = new Display(this))
                    {
                        OnPaint(new MapPaintEventArgs(display, e.ClipRectangle, _drawing));
                        OutputDisplayObject(display, e);
                    }
                }
                else
                {
                    // of the previous routines were not called we render the current map content into the window
                    Point renderPoint = Point.Empty;
                    IntPtr hdc = e.Graphics.GetHdc();
                    // The device context is released right after the native draw, because the
                    // Graphics object cannot be used while its HDC is held.
                    NativeMethods.Map_DrawOffscreenImage(_nativeMap.Handle, hdc, ref renderPoint, new CoreEnvelope(e.ClipRectangle));
                    e.Graphics.ReleaseHdc(hdc);
                }
            }
        }

        /// <summary>
        /// Once initialized, no background is erased before the map image is drawn; only the
        /// placeholder path gets the base background.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            if (((IIMap)this).IsInitialized)
                return;

            base.OnPaintBackground(pevent);
        }

        /// <summary>
        /// Takes keyboard focus on click so the key handlers below receive input; base.OnClick runs
        /// even if focusing throws.
        /// </summary>
        protected override void OnClick(EventArgs e)
        {
            try
            {
                if (!Focused)
                    Focus();
            }
            finally
            {
                base.OnClick(e);
            }
        }
        
        /// <summary>
        /// Shared routing for double-click, mouse and key input: the current map action gets the
        /// event if one is set; otherwise, with built-in navigation on, the built-in action is
        /// reactivated and gets it.
        /// </summary>
        protected override void OnDoubleClick(EventArgs e)
        {
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnDoubleClick(e);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnDoubleClick(e);
            }
            
            base.OnDoubleClick(e);
        }
        
        /// <summary>
        /// Returns early when nothing consumes the event, which also skips the ToMap conversion.
        /// The args carry the client position and its map coordinate, null while uninitialized; the
        /// action handles the event before MouseDown subscribers see it.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            if ((MouseDown == null) && (CurrentMapAction == null) && (!_useBuiltInNavigation))
                return;

            MapMouseEventArgs mouseEventArgs = new MapMouseEventArgs(e.Button, -1, e.X, e.Y, -1, ToMap(e.X, e.Y));
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnMouseDown(mouseEventArgs);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnMouseDown(mouseEventArgs);
            }

            if (MouseDown != null)
                MouseDown(this, mouseEventArgs);
        }

        /// <summary>
        /// Same filtering and routing as OnMouseDown, so pointer moves with no consumer cost no map
        /// conversion.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if ((MouseMove == null) && (CurrentMapAction == null) && (!_useBuiltInNavigation))
                return;

            MapMouseEventArgs mouseEventArgs = new MapMouseEventArgs(e.Button, -1, e.X, e.Y, -1, ToMap(e.X, e.Y));
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnMouseMove(mouseEventArgs);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnMouseMove(mouseEventArgs);
            }

            if (MouseMove != null)
                MouseMove(this, mouseEventArgs);
        }

        /// <summary>
        /// Same filtering and routing as OnMouseDown, with MouseUp subscribers notified after the
        /// action.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if ((MouseUp == null) && (CurrentMapAction == null) && (!_useBuiltInNavigation))
                return;

            MapMouseEventArgs mouseEventArgs = new MapMouseEventArgs(e.Button, -1, e.X, e.Y, -1, ToMap(e.X, e.Y));
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnMouseUp(mouseEventArgs);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnMouseUp(mouseEventArgs);
            }

            if (MouseUp != null)
                MouseUp(this, mouseEventArgs);
        }

        /// <summary>
        /// Key events follow the same routing as double-click, with base handling afterwards.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnKeyDown(e);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnKeyDown(e);
            }
            
            base.OnKeyDown(e);
        }

        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnKeyPress(e);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnKeyPress(e);
            }

            base.OnKeyPress(e);
        }

        protected override void OnKeyUp(KeyEventArgs e)
        {
            if (CurrentMapAction != null)
            {
                CurrentMapAction.OnKeyUp(e);
            }
            else if (_useBuiltInNavigation)
            {
                _builtInMapAction.Active = true;
                _builtInMapAction.OnKeyUp(e);
            }
            
            base.OnKeyUp(e);
        }

        /// <summary>
        /// Resetting the counter makes DrawingEnabled report true once the window is gone; base
        /// handling runs even if the reset throws.
        /// </summary>
        protected override void OnHandleDestroyed(EventArgs e)
        {
            try
            {
                _drawingDisableCounter = 0;
            }
            finally
            {
                base.OnHandleDestroyed(e);
            }
        }

        #endregion
        #region IMap Members

        /// <summary>
        /// Exposes Control.Invoke through IMap so interface callers can marshal work onto the UI
        /// thread and get its return value.
        /// </summary>
        object IMap.Invoke(Delegate method, object[] args)
        {
            return Invoke(method, args);
        }

        #endregion
    }
}
