/*
 * Hosts a native map engine inside a WPF user control. The Initialized handler creates the native
 * map handle. The control then passes size, extent, scale, rotation, colour and drawing options to
 * the engine, and on each render copies the engine's offscreen image into a WriteableBitmap shown
 * by an Image. Native render-progress callbacks are sent to the dispatcher thread, where they
 * become InvalidateVisual calls and drawing started or completed events. Map layers call the IIMap
 * members to initialize the map from a layer's spatial reference, request redraws and report
 * synchronization. Mouse and wheel handlers drive pan, zoom and recenter navigation, animating a
 * canvas snapshot with storyboards, and screen values are converted between device-independent
 * units and pixels using the DPI read at initialization.
 */
namespace ESRI.ArcGIS.Mobile.WPF
{
    using ESRI.ArcGIS.Mobile.CoreApi;
    using ESRI.ArcGIS.Mobile.Exceptions;
    using ESRI.ArcGIS.Mobile.FeatureCaching;
    using ESRI.ArcGIS.Mobile.Geometries;
    using ESRI.ArcGIS.Mobile.Native;
    using ESRI.ArcGIS.Mobile.Properties;
    using ESRI.ArcGIS.Mobile.SpatialReferences;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Runtime.CompilerServices;
    using System.Threading;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Interop;
    using System.Windows.Media;
    using System.Windows.Media.Animation;
    using System.Windows.Media.Imaging;
    using System.Windows.Shapes;
    using ESRI.ArcGIS.Mobile.Sketch;
    using CoreColor = ESRI.ArcGIS.Mobile.NativeMethods.CoreColor;
    using Point = System.Windows.Point;
    using NativeMethods = ESRI.ArcGIS.Mobile.NativeMethods;

    public partial class Map : UserControl, IIMap, IMap, IMapEvents, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Pan tolerance as set through PanTolerance (0 to 200). _dpiTolerance holds the same value
        /// converted by PixelUnitToDeviceUnit, and CanPan compares against that converted value.
        /// </summary>
        private int _tolerance;
        private double _dpiTolerance;
        /// <summary>
        /// Backing flag for IsValid. The public getter also requires a live native handle, so this
        /// flag alone does not make the map valid.
        /// </summary>
        private bool _isValid;
        private Envelope _fullExtent = new Envelope();
        private double _rotationAngle;
        /// <summary>
        /// A value of -1 means no scale is known yet. Initialize sends a positive value that was
        /// set earlier to the native map; otherwise it reads the native scale into this field.
        /// </summary>
        private double _scale = -1;
        private bool _refreshOnDataChange;
        private bool _antialiased;
        private System.Drawing.Color _color;
        private WriteableBitmap _writeableBitmap;
        /// <summary>
        /// Counts overlapping data synchronizations, so DataSynchronizationStarted is raised only
        /// on the first start and DataSynchronizationFinished only when the last one ends. It is
        /// changed through Interlocked because layers may report from other threads.
        /// </summary>
        private int _synchronizationRefCount;
        /// <summary>
        /// Nesting depth of DisableDrawing calls. Native drawing is switched off while this is
        /// above zero and switched back on when EnableDrawing brings it back to zero.
        /// </summary>
        private int _drawingDisableCounter;
        private bool _useThreadedDrawing;
        /// <summary>
        /// Both callback delegates are created in Map_Initialized and handed to Map_Create. Keeping
        /// them in fields keeps them referenced by the control, and OnRenderProgress reuses this
        /// one to post itself to the dispatcher.
        /// </summary>
        private NativeMethods.MapRenderProgressCallback _renderProgressHandler;
        private NativeMethods.MapRenderingGraphicLayersCallback _graphicRenderingHandler;
        private NativeMapHandle _nativeMap;
        /// <summary>
        /// Screen DPI read from NativeMethods.GetDPI in Map_Initialized. At 96 the device-unit and
        /// pixel conversions return their input unchanged.
        /// </summary>
        private int _dpi;
        /// <summary>
        /// Defaults to None. Each change runs NavigationModeChanged, which shows or hides the
        /// rubber band outline.
        /// </summary>
        public static readonly DependencyProperty CurrentNavigationModeProperty = DependencyProperty.Register("CurrentNavigationMode", typeof(NavigationMode), typeof(Map), new FrameworkPropertyMetadata(NavigationMode.None, new PropertyChangedCallback(Map.NavigationModeChanged)));
        public static readonly DependencyProperty EnableNavigationAnimationsProperty = DependencyProperty.Register("EnableNavigationAnimations", typeof(bool), typeof(Map), new UIPropertyMetadata(false));
        public static readonly DependencyProperty EnableMouseWheelNavigationProperty = DependencyProperty.Register("EnableMouseWheelNavigation", typeof(bool), typeof(Map), new UIPropertyMetadata(false));
        /// <summary>
        /// True while the fade storyboard is playing. The mouse handlers check it to stop the fade
        /// or to skip navigation.
        /// </summary>
        private bool _isAnimationRunning;
        /// <summary>
        /// Set by OnExtentChanged and cleared by the next OnRender, which starts the fade-in
        /// storyboard once per extent change.
        /// </summary>
        private bool _fadeInOnRender;
        /// <summary>
        /// Press position and latest drag position, both in mapcanvas coordinates. Pan, rubber band
        /// geometry and the final zoom rectangle are computed from them.
        /// </summary>
        private Point _mouseLeftDownPoint;
        private Point _mouseLeftLastPoint;
        private Storyboard _scalingStoryboard;
        private Storyboard _fadeStoryboard;
        private Storyboard _opacityStoryboard;
        private Storyboard _ellipseStoryboard;
        private Storyboard _panStoryBoard;
        /// <summary>
        /// Set once a pan drag has passed the tolerance so later moves pan without rechecking. Each
        /// left-button press resets it.
        /// </summary>
        private bool _ignoreTolerance;
        /// <summary>
        /// Host element for graphic layers, added to displayCanvas in Map_Initialized.
        /// MapGraphicLayers exposes its Children.
        /// </summary>
        private MapGraphicLayer _MapGraphicLayers;

        /// <summary>
        /// DataSynchronizationStarted and DataSynchronizationFinished are paired by the reference
        /// count in _synchronizationRefCount.
        /// </summary>
        public event EventHandler DataSynchronizationStarted;
        public event EventHandler DataSynchronizationFinished;
        public event EventHandler IsValidChanged;
        public event System.ComponentModel.ListChangedEventHandler MapLayerCollectionChanged;
        public event EventHandler ExtentChanged;
        public event EventHandler LayersDrawingStarted;
        public event EventHandler LayersDrawingCompleted;
        public event EventHandler RotationAngleChanged;

        /// <summary>
        /// Only builds the XAML-defined content. The native map, layer collection, DPI and
        /// storyboards are assigned in Map_Initialized.
        /// </summary>
        public Map()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Both sizes are ActualWidth and ActualHeight truncated to int, in device-independent
        /// units rather than pixels.
        /// </summary>
        int IIMap.ControlWidth
        {
            get { return (int)this.ActualWidth; }
        }

        int IIMap.ControlHeight
        {
            get { return (int)this.ActualHeight; }
        }

        /// <summary>
        /// Returns true only when this call initializes the map from the given layer. Once the map
        /// is initialized, each later layer is only checked: a different spatial reference throws
        /// InvalidSpatialReferenceException, and a matching one returns false.
        /// </summary>
        bool IIMap.InitializeAndValidate(MapLayer mapLayer)
        {
            if (((IIMap)this).IsInitialized == true)
            {
                //validate the spatial reference is the same as the new Maplayer
                this.ValidateSpatialReference(mapLayer);
                return false;
            }
            else
            {
                // Returns false without changing anything when the layer or its spatial reference
                // is null.
                return Initialize(mapLayer);
            }
        }

        /// <summary>
        /// Called after every native change of extent, size, pan or scale. It reloads the cached
        /// scale from the engine, arms the fade-in for the next render, and raises ExtentChanged
        /// only once the map has a spatial reference.
        /// </summary>
        void IIMap.OnExtentChanged()
        {
            if (!_nativeMap.IsInvalid)
            {
                _scale = NativeMethods.Map_GetScale(_nativeMap);
            }
            _fadeInOnRender = true;

            if (this.ExtentChanged != null && ((IIMap)this).IsInitialized == true)
            {
                this.ExtentChanged(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// May be called from any thread. Off the dispatcher thread it posts itself back
        /// asynchronously and returns. On the UI thread it redraws only the changed layer, and only
        /// when the change extent intersects the visible rotated extent.
        /// </summary>
        void IIMap.OnMapLayerDataChanged(object sender, DataChangedEventArgs args)
        {
            if (!this.Dispatcher.Thread.Equals(Thread.CurrentThread))
            {
                // BeginInvoke is asynchronous, so the caller returns before the redraw is
                // requested.
                this.Dispatcher.BeginInvoke(new EventHandler<DataChangedEventArgs>(((IIMap)this).OnMapLayerDataChanged), new Object[] { sender, args });
                return;
            }
            // get the changed extent
            if (args == null)
            {
                return;
            }
            Envelope currentExtent = this.RotatedExtent;
            if (currentExtent == null)
            {
                return;
            }

            if (!(currentExtent.Intersects(args.Extent)))
            {
                return;
            }


            // The native redraw is addressed by the layer's index in MapLayers, so the sender must
            // be a MapLayer.
            MapLayer changedLayer = sender as MapLayer;
            if (changedLayer == null)
            {
                return;
            }
            if (_nativeMap.IsInvalid) return;
            NativeMethods.Map_RedrawForMapLayerChanged(_nativeMap, this.MapLayers.IndexOf(changedLayer));
        }

        /// <summary>
        /// Returns true in every case. It cancels native drawing only when the handle is valid.
        /// </summary>
        bool IIMap.StopDrawing()
        {
            if (_nativeMap.IsInvalid)
            {
                return true;
            }
            NativeMethods.Map_CancelDrawing(_nativeMap);
            return true;
        }

        /// <summary>
        /// A null layer cancels all drawing. Otherwise the native map decides from the layer's
        /// index whether to cancel, and its answer is returned.
        /// </summary>
        bool IIMap.StopDrawing(MapLayer layer)
        {
            if (layer == null)
                return ((IIMap)this).StopDrawing();

            if (_nativeMap.IsInvalid)
            {
                return true;
            }
            return NativeMethods.Map_CancelDrawingConditional(_nativeMap, this.MapLayers.IndexOf(layer));

        }

        /// <summary>
        /// Any visibility change forces a full native redraw rather than a redraw of one layer.
        /// </summary>
        void IIMap.OnMapLayerVisibilityChanged()
        {
            if (_nativeMap.IsInvalid)
            {
                return;
            }
            NativeMethods.Map_FullRedraw(_nativeMap);
        }

        void IIMap.OnMapLayerListChanged(System.ComponentModel.ListChangedEventArgs e)
        {
            // The finally block raises MapLayerCollectionChanged even when the redraw throws.
            try
            {
                ((IIMap)this).OnMapLayerVisibilityChanged();
            }
            finally
            {
                this.OnMapLayerCollectionChanged(e);
            }
        }

        /// <summary>
        /// Ignored while the map is not valid. Example: two synchronizations start, the count goes
        /// 0 to 1 and raises the event, then 1 to 2 with no event.
        /// </summary>
        void IIMap.OnDataSynchronizationStarted()
        {
            if (!this.IsValid) return;

            int counter = Interlocked.Increment(ref _synchronizationRefCount);
            if (counter > 1)
            {
                return;
            }

            if (this.DataSynchronizationStarted == null) return;
            this.DataSynchronizationStarted(this, EventArgs.Empty);
        }

        void IIMap.OnDataSynchronizationFinished()
        {
            if (!this.IsValid) return;
            // CompareExchange with 0 and 0 is an atomic read of the count. A Finished call
            // arriving while the count is zero returns without decrementing.
            if (Interlocked.CompareExchange(ref _synchronizationRefCount, 0, 0) == 0)
            {
                return;
            }
            // Example: with two running, the count goes 2 to 1 and the method returns. The next
            // call takes it from 1 to 0 and raises the event.
            int counter = Interlocked.Decrement(ref _synchronizationRefCount);
            if (counter > 0)
            {
                // another synchronization is still running.
                return;
            }
            // no more synchronizations, raise the event.

            if (this.DataSynchronizationFinished == null) return;
            this.DataSynchronizationFinished(this, EventArgs.Empty);
        }

        /// <summary>
        /// Returns the control to the uninitialized state. Disposing and clearing SpatialReference
        /// makes IsInitialized false before FullExtent is reset, so the empty envelope is stored
        /// but not sent to the native map. The rotation angle is cleared in the field only, with no
        /// native call or RotationAngleChanged event.
        /// </summary>
        void IIMap.Reset()
        {
            this.IsValid = false;

            if (this.SpatialReference != null)
                this.SpatialReference.Dispose();
            this.SpatialReference = null;
            this.FullExtent = new Envelope();
            this._rotationAngle = 0D;
            this._scale = -1D;
            this._synchronizationRefCount = 0;
            if (_nativeMap.IsInvalid)
            {
                return;
            }
            double inchFactor = 0D;
            // A zero inch factor is passed to the native map only when its handle is still valid.
            NativeMethods.Map_SetInchUnitFactor(_nativeMap, ref inchFactor);
        }

        /// <summary>
        /// Only Pan mode can pan. After _ignoreTolerance is set every move qualifies; before that,
        /// the squared drag distance must exceed the squared tolerance, both truncated to int.
        /// Example: tolerance 5 gives 25. A drag of (3,4) gives 25 and fails; (4,4) gives 32 and
        /// passes.
        /// </summary>
        internal bool CanPan(Point mouseDownPoint, Point mouseUpPoint)
        {
            if (this.CurrentNavigationMode != NavigationMode.Pan)
            {
                return false;
            }
            if (_ignoreTolerance == true)
            {
                return true;
            }

            int deltaSquared = (int)(System.Math.Pow(mouseUpPoint.X - mouseDownPoint.X, 2) + System.Math.Pow(mouseUpPoint.Y - mouseDownPoint.Y, 2));

            return (deltaSquared > (int)Math.Pow(_dpiTolerance, 2));

        }

        /// <summary>
        /// Requires a layer with a spatial reference. The map builds its own SpatialReference from
        /// the layer's factory code when it is positive, otherwise from its coordinate system
        /// string. It then sets the inch factor and the initial extent before deciding the scale.
        /// IsValid is set last, so listeners see a fully set up map.
        /// </summary>
        private bool Initialize(MapLayer mapLayer)
        {
            if (mapLayer == null) return false;
            if (mapLayer.SpatialReference == null) return false;

            try
            {
                // On first initialization SpatialReference is still null, so the FullExtent setter
                // only stores the envelope here and does not pass it to the native map.
                this.FullExtent = mapLayer.FullExtent;
                if (mapLayer.SpatialReference.FactoryCode > 0)
                {
                    this.SpatialReference = SpatialReference.Create(mapLayer.SpatialReference.FactoryCode);
                }
                else
                {
                    this.SpatialReference = SpatialReference.Create(mapLayer.SpatialReference.CoordinateSystemString);
                }
                var inchFactor = this.SpatialReference.Unit.InchUnitFactor;
                NativeMethods.Map_SetInchUnitFactor(_nativeMap, ref inchFactor);
                NativeMethods.Map_SetCurrentExtent(_nativeMap, mapLayer.InitialExtent);
                //If the map is being deserialized from XML, we need to set the scale from the XML
                if (_scale > 0D)
                {
                    NativeMethods.Map_SetScale(_nativeMap, ref _scale);
                }
                else
                {
                    // this map is being created for the first time.
                    _scale = NativeMethods.Map_GetScale(_nativeMap);
                }
                this.IsValid = true;
            }
            catch (Exception)
            {
                //pass the InvalidSpatialReference up (to signal mapLayer creation to find a good SR)
                throw;
            }
            return true;
        }

        /// <summary>
        /// Undoes one DisableDrawing. Example: two disables give 2; the first enable returns 1, and
        /// the second turns native drawing on and returns 0. Further calls at zero return 0 and
        /// change nothing, as does any call with an invalid handle.
        /// </summary>
        public int EnableDrawing()
        {
            if (_nativeMap.IsInvalid)
            {
                return 0;
            }
            if (_drawingDisableCounter == 0) return 0; // its enabled
            if (_drawingDisableCounter == 1) NativeMethods.Map_SetDrawingEnabled(_nativeMap, true);
            return --_drawingDisableCounter;
        }

        /// <summary>
        /// Only the first of nested calls switches native drawing off. Each call returns the new
        /// depth.
        /// </summary>
        public int DisableDrawing()
        {
            if (_nativeMap.IsInvalid)
            {
                return 0;
            }
            if (_drawingDisableCounter == 0)
                NativeMethods.Map_SetDrawingEnabled(_nativeMap, false);
            return ++_drawingDisableCounter;
        }

        /// <summary>
        /// Reflects only the nesting counter, not a query of the native map.
        /// </summary>
        public bool DrawingEnabled
        {
            get
            {
                return (_drawingDisableCounter == 0);
            }
        }

        /// <summary>
        /// Called by the native map through _renderProgressHandler, possibly off the UI thread. It
        /// then re-posts itself to the dispatcher with a new CoreRectangle built from updateRect.
        /// On the UI thread, progress values become repaint requests and LayersDrawingStarted or
        /// LayersDrawingCompleted events.
        /// </summary>
        private void OnRenderProgress(IntPtr contextHandle, RenderProgress renderProgress, CoreRectangle updateRect)
        {
            if (this.InvokeRequired == true)
            {
                this.Dispatcher.BeginInvoke(_renderProgressHandler, new object[] { contextHandle, renderProgress, new CoreRectangle(updateRect) });
                return;
            }
            switch (renderProgress)
            {
                case RenderProgress.Started:
                    {
                        this.OnLayersDrawingStarted();
                        break;
                    }
                case RenderProgress.Update:
                    {
                        // InvalidateVisual leads to OnRender, which copies the native offscreen
                        // image into the bitmap. The native repaint flag limits this to updates
                        // that changed the image.
                        if ((IsNativeMapValid() == true) && (NativeMethods.Map_GetRepaint(_nativeMap) == true))
                        {
                            this.InvalidateVisual();
                        }
                        break;
                    }
                // FinishedNoUpdate and Canceled both end drawing without a repaint request.
                case RenderProgress.FinishedNoUpdate:
                case RenderProgress.Canceled:
                    {
                        this.OnLayersDrawingCompleted();
                        break;
                    }
                case RenderProgress.Finished:
                    {
                        if (this.IsNativeMapValid() == true &&
                           NativeMethods.Map_GetRepaint(_nativeMap) == true)
                        {
                            this.InvalidateVisual();
                        }
                        this.OnLayersDrawingCompleted();
                        break;
                    }
                default:
                    {
                        break;
                    }
            }
        }

        /// <summary>
        /// Returns false for every call and ignores the context handle.
        /// </summary>
        private bool OnRenderingGraphicLayers(IntPtr contextHandle)
        {
            return false;
        }

        /// <summary>
        /// Also checks for null, because Dispose sets _nativeMap to null.
        /// </summary>
        private bool IsNativeMapValid()
        {
            if (_nativeMap == null)
            {
                return false;
            }
            return (_nativeMap.IsInvalid == false);
        }

        /// <summary>
        /// A null layer or null spatial reference passes without checking. Otherwise the layer's
        /// spatial reference must be equivalent to the map's, or the method throws.
        /// </summary>
        private void ValidateSpatialReference(MapLayer mapLayer)
        {
            if (mapLayer == null || mapLayer.SpatialReference == null)
            {
                return;
            }
            if (!mapLayer.SpatialReference.EquivalentTo(this.SpatialReference))
            {
                throw new InvalidSpatialReferenceException(Properties.Resources.InvalidOperationException_MapSpatialReferenceMismatch);
            }
        }

        /// <summary>
        /// Each event-raising helper below invokes its event with this control as sender and does
        /// nothing when there are no subscribers.
        /// </summary>
        private void OnMapLayerCollectionChanged(System.ComponentModel.ListChangedEventArgs e)
        {
            if (this.MapLayerCollectionChanged != null)
            {
                this.MapLayerCollectionChanged(this, e);
            }
        }

        private void OnLayersDrawingStarted()
        {
            if (this.LayersDrawingStarted != null)
            {
                this.LayersDrawingStarted(this, EventArgs.Empty);
            }
        }

        private void OnLayersDrawingCompleted()
        {
            if (this.LayersDrawingCompleted != null)
            {
                this.LayersDrawingCompleted(this, EventArgs.Empty);
            }
        }

        private void OnRotationAngleChanged()
        {
            if (this.RotationAngleChanged != null)
            {
                this.RotationAngleChanged(this, EventArgs.Empty);
            }
        }

        private void OnIsValidChanged()
        {
            if (this.IsValidChanged != null)
            {
                this.IsValidChanged(this, EventArgs.Empty);
            }
        }

        // Adjusts the extent so that it has the same aspect ratio as
        // the display control.
        private Envelope NormalizeExtent(Envelope extent)
        {

            // Only grows the extent, in one direction, to match the control's aspect ratio.
            // Example: a 400 by 200 control gives ratio 2. A 100 by 100 extent has Height times 2
            // equal to 200, which is greater than 100, so ResizeX gets (200 - 100) * 0.5 = 50.
            double aspectRatio = this.ActualWidth /
                                 this.ActualHeight;
            // Changes are made on a new Envelope built from extent.
            Envelope normalizedExtent =
                new Envelope(extent);
            if (normalizedExtent.Height * aspectRatio > normalizedExtent.Width)
            {
                //need to zoom out x
                normalizedExtent.ResizeX((normalizedExtent.Height * aspectRatio - normalizedExtent.Width) * 0.5);
            }
            else if (normalizedExtent.Width / aspectRatio > normalizedExtent.Height)
            {
                //need to zoom out y
                normalizedExtent.ResizeY((normalizedExtent.Width / aspectRatio - normalizedExtent.Height) * 0.5);
            }
            return normalizedExtent;
        }

        /// <summary>
        /// Converts a client rectangle in device-independent units to a map envelope, then widens
        /// it to the control's aspect ratio. Returns null before the map is initialized.
        /// </summary>
        private Envelope GetZoomInExtent(int x, int y, int width, int height)
        {
            Envelope newExtent = this.ToMap(new System.Drawing.Rectangle(x, y, width, height));
            if (newExtent == null)
            {
                return null;
            }

            Envelope normalizedExtent = this.NormalizeExtent(newExtent);

            return normalizedExtent;
        }

        /// <summary>
        /// Returns null when the map is not initialized or the rectangle converts to a zero or
        /// negative size. Otherwise it scales the current extent up by the ratio of the current
        /// width to the rectangle's width and re-centres it.
        /// </summary>
        private Envelope GetZoomOutExtent(int x, int y, int width, int height)
        {
            Envelope requestedExtent = this.ToMap(new System.Drawing.Rectangle(x, y, width, height));

            if (requestedExtent == null || requestedExtent.Height <= 0 || requestedExtent.Width <= 0)
            {
                return null;
            }

            double mapAR = this.ActualWidth / this.ActualHeight;
            double requestedAR = requestedExtent.Width / requestedExtent.Height;
            double adjustedWidth, adjustedHeight;

            // this logic expands the zoom in extent to fit the mapcontrol's aspect ratio.
            // it does this by shrinking the requested extent and then expanding it out again
            // using post calculations
            if (requestedAR > mapAR)
            {
                // Example: control AR 2 and a 300 by 100 request (AR 3) give an adjusted width of
                // 200. XMin moves in by 50, so the box keeps its centre.
                adjustedWidth = requestedExtent.Height * mapAR;
                requestedExtent.XMin += (requestedExtent.Width - adjustedWidth) * 0.5;
                requestedExtent.XMax = requestedExtent.XMin + adjustedWidth;
            }
            else
            {
                // Example: control AR 2 and a 100 by 100 request give an adjusted height of 50.
                // YMin moves up by 25.
                adjustedHeight = requestedExtent.Width / mapAR;
                requestedExtent.YMin += (requestedExtent.Height - adjustedHeight) * 0.5;
                requestedExtent.YMax = requestedExtent.YMin + adjustedHeight;
            }

            //Cached the ORIGINAL, rectangle CenterX, and CenterY for future use.
            double requestedExtentCenterX = requestedExtent.XCenter;
            double requestedExtentCenterY = requestedExtent.YCenter;

            double requestedExtentWidth = requestedExtent.Width;

            Envelope currentExtent = this.Extent;

            //This should never happen. The Rectangle should always have an actual height
            //and width since its calculated from the mouse position. However, there is
            //scenarios where for some reason the height is returned as 0, hence, we error
            //check it. Ideally, this should never happen.
            if (requestedExtentWidth == 0)
                return currentExtent;

            //Cache the original center of the current extent before any calculations.
            double currentExtentCenterX = currentExtent.XCenter;
            double currentExtentCenterY = currentExtent.YCenter;

            //Shrink the currentExtent down to a scale which is the same as the requestedExtent
            //(aka the rectangle the user just drew). Arbitrarily, we use the width for all calculations.
            //All widths between the original currentExtent, and the requestedExtent (the user's rectangle)
            //are POTENTIALLY different due to eleven decimal place precision in the native code.
            //By using the ratio, our deviation is reduced to seven decimal places (as seen via
            //debugging).
            double ratio = currentExtent.Width / requestedExtentWidth;
            currentExtent.Resize(ratio);

            //Center the Shrunken currentExtent to the centroid of the Rectangle/RequestedExtent (aka
            //the rectangle that the user drew).
            currentExtent.CenterAt(
                currentExtentCenterX + (currentExtentCenterX - requestedExtentCenterX) * ratio,
                currentExtentCenterY + (currentExtentCenterY - requestedExtentCenterY) * ratio);

            return currentExtent;
        }

        /// <summary>
        /// The scaling storyboard must have four DoubleAnimationUsingKeyFrames children in this
        /// order: scale X, scale Y, translate X, translate Y. Each needs at least two key frames,
        /// otherwise the casts or indexes throw. Each animation runs from identity (1 or 0) to the
        /// given value. The origin is relative, 0 to 1, on mapSnapshot.
        /// </summary>
        private void SetScaleAnimationValues(double scaleFactor, double deltaX, double deltaY, Point renderTransformOrigin)
        {
            //xAnimations[0]
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[0]).KeyFrames[0].SetValue(DoubleKeyFrame.ValueProperty, 1.0D);
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[0]).KeyFrames[1].SetValue(DoubleKeyFrame.ValueProperty, scaleFactor);

            //yAnimations[1]
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[1]).KeyFrames[0].SetValue(DoubleKeyFrame.ValueProperty, 1.0D);
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[1]).KeyFrames[1].SetValue(DoubleKeyFrame.ValueProperty, scaleFactor);

            //translationXAnimations[2]
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[2]).KeyFrames[0].SetValue(DoubleKeyFrame.ValueProperty, 0.0D);
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[2]).KeyFrames[1].SetValue(DoubleKeyFrame.ValueProperty, deltaX);

            //translationYAnimations [3]
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[3]).KeyFrames[0].SetValue(DoubleKeyFrame.ValueProperty, 0.0D);
            ((DoubleAnimationUsingKeyFrames)_scalingStoryboard.Children[3]).KeyFrames[1].SetValue(DoubleKeyFrame.ValueProperty, deltaY);

            mapSnapshot.RenderTransformOrigin = renderTransformOrigin;
        }

        /// <summary>
        /// Children 0 and 1 of the pan storyboard must be DoubleAnimation for the X and Y offsets.
        /// Targets are in device-independent units.
        /// </summary>
        private void SetPanAnimaitonValues(double toXValue, double toYValue, Duration duration)
        {
            ((DoubleAnimation)_panStoryBoard.Children[0]).To = toXValue;
            ((DoubleAnimation)_panStoryBoard.Children[0]).Duration = duration;

            ((DoubleAnimation)_panStoryBoard.Children[1]).To = toYValue;
            ((DoubleAnimation)_panStoryBoard.Children[1]).Duration = duration;
        }

        /// <summary>
        /// Converts device-independent units (1/96 inch) to pixels at _dpi, rounding up. Example at
        /// 144 dpi: 100 gives 150, and 10.1 gives ceil(15.15) = 16. At exactly 96 the value is
        /// truncated instead, so 10.7 gives 10.
        /// </summary>
        private int DeviceUnitToPixelUnit(double deviceUnit)
        {
            if (_dpi == 96)
            {
                return (int)deviceUnit;
            }
            return (int)Math.Ceiling(deviceUnit * ((double)_dpi / 96));
        }

        /// <summary>
        /// Inverse of DeviceUnitToPixelUnit, returning a double. Example at 144 dpi: 150 gives 100.
        /// Callers cast the result to int, which truncates.
        /// </summary>
        private double PixelUnitToDeviceUnit(int pixelUnit)
        {
            if (_dpi == 96)
            {
                return pixelUnit;
            }
            return pixelUnit / ((double)_dpi / 96);
        }

        /// <summary>
        /// Does nothing with an invalid handle. Otherwise it allocates a new Bgr24 bitmap at the
        /// pixel size, for OnRender to copy into, and then resizes the native map. The extent is
        /// refreshed only when the native call reports a change.
        /// </summary>
        private void SetMapSize(System.Windows.Size newSize)
        {
            if (_nativeMap.IsInvalid)
            {
                return;
            }
            System.Drawing.Size pixelSize = new System.Drawing.Size();
            pixelSize.Width = DeviceUnitToPixelUnit(newSize.Width);
            pixelSize.Height = DeviceUnitToPixelUnit(newSize.Height);

            _writeableBitmap = new WriteableBitmap(pixelSize.Width, pixelSize.Height, _dpi, _dpi, PixelFormats.Bgr24, null);
            if (NativeMethods.Map_SetSize(_nativeMap, ref pixelSize))
            {
                ((IIMap)this).OnExtentChanged();
            }
        }

        private void SetCanvasPosition(UIElement element, double left, double top)
        {
            Canvas.SetLeft(element, left);
            Canvas.SetTop(element, top);
        }

        /// <summary>
        /// Renders displayCanvas at the given device-independent size into a Pbgra32 bitmap sized
        /// in pixels. A frozen copy becomes the Visual of the target shape's VisualBrush, which
        /// must be the shape's Fill. Callers pass _writeableBitmap.Width and Height, which WPF
        /// reports in device-independent units.
        /// </summary>
        private void CreateSnapShot(System.Windows.Size size,
            Shape targetShape)
        {
            Transform transform = displayCanvas.LayoutTransform;
            // The layout transform is removed for the measure, arrange and render steps and
            // restored at the end, so the snapshot is taken untransformed.
            displayCanvas.LayoutTransform = null;
            displayCanvas.Measure(size);
            displayCanvas.Arrange(new Rect(size));

            int width = DeviceUnitToPixelUnit(size.Width);
            int height = DeviceUnitToPixelUnit(size.Height);
            RenderTargetBitmap renderTargetBitmap = new RenderTargetBitmap(width, height, _dpi, _dpi, PixelFormats.Pbgra32);
            renderTargetBitmap.Render(displayCanvas);

            System.Windows.Controls.Image img = new System.Windows.Controls.Image();
            img.Source = renderTargetBitmap.GetCurrentValueAsFrozen() as ImageSource;

            // Set a VisualBrush with the image as its Visual.
            ((VisualBrush)targetShape.Fill).Visual = img;

            // Set the appropriate viewbox.
            ((VisualBrush)targetShape.Fill).Viewbox = new Rect(0, 0, size.Width, size.Height);

            // Set the size of the Shape.
            targetShape.Width = size.Width;
            targetShape.Height = size.Height;

            displayCanvas.LayoutTransform = transform;
        }

        #region IMap Members


        /// <summary>
        /// Always returns two elements. An entry the native call leaves out stays an empty
        /// Rectangle. Values are native pixels and are not converted to device units.
        /// </summary>
        public System.Drawing.Rectangle[] GetRedrawRectangles()
        {
            CoreRectangle[] rects = NativeMethods.Map_GetRedrawRectangles(_nativeMap);
            System.Drawing.Rectangle[] newRects = new System.Drawing.Rectangle[2];
            if ((rects.Length > 0) && (rects[0] != null))
            {
                newRects[0] = new System.Drawing.Rectangle(rects[0].XOrigin, rects[0].YOrigin, rects[0].Width, rects[0].Height);
            }
            if ((rects.Length > 1) && (rects[1] != null))
            {
                newRects[1] = new System.Drawing.Rectangle(rects[1].XOrigin, rects[1].YOrigin, rects[1].Width, rects[1].Height);
            }
            return newRects;
        }

        /// <summary>
        /// Returns IntPtr.Zero when the native handle is invalid.
        /// </summary>
        public IntPtr GetMapDrawingCancelReference()
        {
            if (_nativeMap.IsInvalid)
            {
                return IntPtr.Zero;
            }
            return NativeMethods.Map_GetDrawingCanceledRef(_nativeMap);
        }

        /// <summary>
        /// The getter returns null until the map is initialized. The setter ignores calls before
        /// initialization, throws for null, and silently ignores extents with zero or negative
        /// width or height. Accepted extents are widened to the control's aspect ratio. With
        /// animations on, the snapshot is animated only when one extent contains the other; a
        /// partly overlapping extent is applied without animation.
        /// </summary>
        public Geometries.Envelope Extent
        {
            get
            {
                //If the Mapcontrol is NOT yet initialized, there is no point in accessing the native code.
                if (((IIMap)this).IsInitialized != true) return null;

                return NativeMethods.Map_GetCurrentExtent(_nativeMap);
            }
            set
            {
                if (((IIMap)this).IsInitialized == false)
                    return;

                if (value == null)
                    throw new ArgumentNullException("value");

                // did the user actually pass bad parameters?
                if (value.Width <= 0 || value.Height <= 0)
                    return;

                Geometries.Envelope normalizedExtent = NormalizeExtent(value);
                if (this.EnableNavigationAnimations == true &&
                    this.ActualWidth > 0.0D && this.ActualHeight > 0.0D)
                {
                    Envelope currentExtent = this.Extent;
                    // The new extent lies inside the current one, so this is a zoom in: the
                    // snapshot is scaled up toward the target rectangle while displayCanvas stays
                    // hidden.
                    if (currentExtent.Contains(normalizedExtent))
                    {
                        //zooming in
                        //create screenshot of the view in its current state prior to the zoom
                        this.CreateSnapShot(new System.Windows.Size(_writeableBitmap.Width, _writeableBitmap.Height), this.mapSnapshot);
                        this.SetCanvasPosition(this.mapSnapshot, 0, 0);
                        this.mapSnapshot.Visibility = Visibility.Visible;
                        this.displayCanvas.Visibility = Visibility.Hidden;

                        // Example: a current width of 1000 and a new width of 250 give 4, so the
                        // snapshot grows four times.
                        double scaleFactor = currentExtent.Width / normalizedExtent.Width;

                        //Calculate zoomed-in-rectangle's CenterX, and CenterY values in RenderTransform Units
                        System.Drawing.Rectangle clientRectangle = this.ToClient(normalizedExtent);
                        double normalizedExtentCenterX = clientRectangle.Left + (clientRectangle.Width / 2.0D);
                        double normalizedExtentCenterY = clientRectangle.Top + (clientRectangle.Height / 2.0D);

                        //Calcuate the MapControl's CenterX, and CenterY values in terms of RenderTransform Units
                        double mapcontrolCenterX = this.ActualWidth / 2.0D;
                        double mapcontrolCenterY = this.ActualHeight / 2.0D;

                        //Calculate distance between zoomed-in-rectangle and MapControl
                        double distanceFromZoomedInRectangleToMapControlX = mapcontrolCenterX - normalizedExtentCenterX;
                        double distanceFromZoomedInRectangleToMapControlY = mapcontrolCenterY - normalizedExtentCenterY;

                        //if the new extent is contained within the current extent, it's a
                        //regular zoom in, so needs to be scaled to fit. Set it up for the animation.
                        this.SetScaleAnimationValues(scaleFactor, distanceFromZoomedInRectangleToMapControlX, distanceFromZoomedInRectangleToMapControlY, new System.Windows.Point((normalizedExtentCenterX / this.ActualWidth), (normalizedExtentCenterY / this.ActualHeight)));
                        this._scalingStoryboard.Begin(this, true);
                    }
                    else if (normalizedExtent.Contains(currentExtent))
                    {
                        //zooming out
                        //create screenshot of the view
                        this.CreateSnapShot(new System.Windows.Size(_writeableBitmap.Width, _writeableBitmap.Height), this.mapSnapshot);
                        //move the snapshot image so that it will be the title image underneath the map
                        this.SetCanvasPosition(this.mapSnapshot, 0, 0);

                        this.mapSnapshot.Visibility = Visibility.Visible;
                        this.displayCanvas.Visibility = Visibility.Hidden;

                        // Example for a zoom out: a current width of 1000 and a new width of 4000
                        // give 0.25.
                        double scaleFactor = currentExtent.Width / normalizedExtent.Width;

                        double distanceFromCurrentExtentCenterToMapExtentCenterX = normalizedExtent.XCenter - currentExtent.XCenter;
                        double distanceFromCurrentExtentCenterToMapExtentCenterY = normalizedExtent.YCenter - currentExtent.YCenter;

                        // X is negated and Y is not, which matches a map Y axis increasing upward
                        // against a screen Y increasing downward.
                        double XOffsetInRenderTransformUnits = distanceFromCurrentExtentCenterToMapExtentCenterX * -1;
                        double YOffsetInRenderTransformUnits = distanceFromCurrentExtentCenterToMapExtentCenterY;

                        // Example: a 400-wide control, a 4000-wide new extent and a centre 1000
                        // units to the right give 400 * (-1000 / 4000) = -100.
                        double xDelta = this.ActualWidth * (XOffsetInRenderTransformUnits / normalizedExtent.Width);
                        double yDelta = this.ActualHeight * (YOffsetInRenderTransformUnits / normalizedExtent.Height);

                        this.SetScaleAnimationValues(scaleFactor, xDelta, yDelta, new System.Windows.Point(.5, .5));
                        this._scalingStoryboard.Begin(this, true);
                    }

                }

                // The native map reports whether the extent changed. When it did, OnExtentChanged
                // runs and the following render starts the fade; otherwise the control only
                // repaints.
                bool isChanging = NativeMethods.Map_SetCurrentExtent(_nativeMap, normalizedExtent);
                if (isChanging)
                {
                    ((IIMap)this).OnExtentChanged();
                    return;
                }
                this.InvalidateVisual();
            }
        }

        /// <summary>
        /// The getter returns a new Envelope built from the stored one. The setter keeps the given
        /// instance, throws for null, and passes it to the native map only once initialized.
        /// </summary>
        public Envelope FullExtent
        {
            get
            {
                return new Envelope(_fullExtent);
            }
            set
            {
                if (value == null)
                    throw new ArgumentNullException("value");
                _fullExtent = value;

                if (((IIMap)this).IsInitialized != true)
                    return;
                NativeMethods.Map_SetFullExtent(_nativeMap, _fullExtent);
            }
        }

        /// <summary>
        /// Returns null before initialization. OnMapLayerDataChanged tests changed data against
        /// this extent.
        /// </summary>
        public Envelope RotatedExtent
        {
            get
            {
                if (!((IIMap)this).IsInitialized)
                {
                    return null;
                }
                return NativeMethods.Map_GetRotatedExtent(_nativeMap);
            }
        }

        /// <summary>
        /// Both single-argument overloads zoom around the centre of mapcanvas.
        /// </summary>
        public void ZoomIn(double factor)
        {
            Point centerMapPoint = new Point(this.mapcanvas.ActualWidth / 2, this.mapcanvas.ActualHeight / 2);
            this.ZoomIn(centerMapPoint, factor);
        }

        public void ZoomOut(double factor)
        {
            Point centerMapPoint = new Point(this.mapcanvas.ActualWidth / 2, this.mapcanvas.ActualHeight / 2);
            this.ZoomOut(centerMapPoint, factor);
        }

        /// <summary>
        /// Maps a point in relativeTo's coordinates to screen pixels. It goes through the root
        /// visual's transform and offset, then the composition target's device transform, and
        /// finally ClientToScreen on the window handle. The visual must be hosted in an HwndSource.
        /// Rounding is half away from zero: 10.5 gives 11 and -10.5 gives -11.
        /// </summary>
        private static System.Windows.Point TransformToScreen(System.Windows.Point point, Visual relativeTo)
        {
            HwndSource hwndSource = PresentationSource.FromVisual(relativeTo) as HwndSource;
            Visual root = hwndSource.RootVisual;

            // Transform the point from the reference point to the root visual
            GeneralTransform rootTransform = relativeTo.TransformToAncestor(root);
            System.Windows.Point rootPoint = rootTransform.Transform(point);

            // Transform the point from the root visual to the screen
            // This doesn't take rotations or sheering into account
            Matrix rootMatrix = Matrix.Identity;
            Transform rootTransformation = VisualTreeHelper.GetTransform(root);
            if (rootTransformation != null)
            {
                rootMatrix = Matrix.Multiply(rootMatrix, rootTransformation.Value);
            }
            Vector rootOffset = VisualTreeHelper.GetOffset(root);
            rootMatrix.Translate(rootOffset.X, rootOffset.Y);
            System.Windows.Point screenPoint = rootMatrix.Transform(rootPoint);

            // Transform the point from device independent pixels
            // to the point on the screen in pixels
            screenPoint = hwndSource.CompositionTarget.TransformToDevice.Transform(screenPoint);

            WindowsApi.POINT p = new WindowsApi.POINT();
            p.x = (0 < screenPoint.X) ? (int)(screenPoint.X + 0.5) : (int)(screenPoint.X - 0.5);
            p.y = (0 < screenPoint.Y) ? (int)(screenPoint.Y + 0.5) : (int)(screenPoint.Y - 0.5);

            WindowsApi.ClientToScreen(hwndSource.Handle, p);

            return new System.Windows.Point(p.x, p.y);
        }

        /// <summary>
        /// Builds a client rectangle 1/factor the size of the canvas, placed so that point keeps
        /// its relative position. Example: a 400 by 300 canvas, factor 2 and point (100,100) give a
        /// 200 by 150 rectangle at (50,50). The point sits a quarter of the way across, as before.
        /// The extent is applied only if its size is positive.
        /// </summary>
        public void ZoomIn(Point point, double factor)
        {
            Envelope extent = this.Extent;

            Envelope newExtent = null;

            int rectangleWidth = (int)(this.mapcanvas.ActualWidth / factor);
            int rectangleHeight = (int)(this.mapcanvas.ActualHeight / factor);
            int rectangleX = (int)(point.X - point.X / factor);
            int rectangleY = (int)(point.Y - point.Y / factor);
            newExtent = this.GetZoomInExtent(rectangleX, rectangleY, rectangleWidth, rectangleHeight);

            if (newExtent != null && newExtent.Width > 0 && newExtent.Height > 0)
            {
                this.Extent = newExtent;
            }
        }

        /// <summary>
        /// Rectangle values are truncated to int before conversion.
        /// </summary>
        public void ZoomIn(System.Windows.Rect rectangle)
        {
            var newExtent = this.GetZoomInExtent((int)rectangle.Left, (int)rectangle.Top, (int)rectangle.Width, (int)rectangle.Height);
            if (newExtent != null)
            {
                this.Extent = newExtent;
            }
        }

        /// <summary>
        /// Uses the same rectangle as ZoomIn, but GetZoomOutExtent scales the current extent up by
        /// about factor, reflected around the point.
        /// </summary>
        public void ZoomOut(Point point, double factor)
        {
            Envelope extent = this.Extent;

            Envelope newExtent = null;

            int rectangleWidth = (int)(this.mapcanvas.ActualWidth / factor);
            int rectangleHeight = (int)(this.mapcanvas.ActualHeight / factor);
            int rectangleX = (int)(point.X - point.X / factor);
            int rectangleY = (int)(point.Y - point.Y / factor);
            newExtent = this.GetZoomOutExtent(rectangleX, rectangleY, rectangleWidth, rectangleHeight);
            if (newExtent != null)
            {
                this.Extent = newExtent;
            }
        }

        public void ZoomOut(System.Windows.Rect rectangle)
        {
            var newExtent = this.GetZoomOutExtent((int)rectangle.Left, (int)rectangle.Top, (int)rectangle.Width, (int)rectangle.Height);
            if (newExtent != null)
            {
                this.Extent = newExtent;
            }
        }

        /// <summary>
        /// Takes offsets in device-independent units and converts them to pixels for the native
        /// pan. Ignored before initialization.
        /// </summary>
        public void Pan(int dx, int dy)
        {
            if (!((IIMap)this).IsInitialized)
            {
                return;
            }
            dx = DeviceUnitToPixelUnit(dx);
            dy = DeviceUnitToPixelUnit(dy);
            if (NativeMethods.Map_Pan(_nativeMap, dx, dy))
            {
                ((IIMap)this).OnExtentChanged();
            }
        }

        /// <summary>
        /// Ignored for a null location or an uninitialized map. It moves the current extent's
        /// centre and applies it through the Extent setter, so normalization and animation apply.
        /// </summary>
        public void CenterAt(Coordinate location)
        {
            if (location == null) return;
            if (!((IIMap)this).IsInitialized)
                return;
            Envelope extent = this.Extent;
            extent.CenterAt(location.X, location.Y);
            this.Extent = extent;
        }

        public Coordinate ToMap(int x, int y)
        {
            System.Drawing.Point clientPoint = new System.Drawing.Point(x, y);
            return this.ToMap(clientPoint);
        }

        /// <summary>
        /// Returns null before initialization. The point is a struct parameter, so converting its
        /// fields to pixels does not affect the caller.
        /// </summary>
        public Geometries.Coordinate ToMap(System.Drawing.Point screenPoint)
        {
            if (!((IIMap)this).IsInitialized)
            {
                return null;
            }
            screenPoint.X = DeviceUnitToPixelUnit(screenPoint.X);
            screenPoint.Y = DeviceUnitToPixelUnit(screenPoint.Y);
            return NativeMethods.Map_ConvertPointToMap(_nativeMap, screenPoint);
        }

        /// <summary>
        /// Each field is rounded up on its own. Example at 144 dpi: an X of 1 and a width of 1 both
        /// become 2.
        /// </summary>
        public Envelope ToMap(System.Drawing.Rectangle screenExtent)
        {
            if (!((IIMap)this).IsInitialized)
            {
                return null;
            }
            int oldWidth = screenExtent.Width;
            int oldHeight = screenExtent.Height;
            screenExtent.X = DeviceUnitToPixelUnit(screenExtent.X);
            screenExtent.Y = DeviceUnitToPixelUnit(screenExtent.Y);
            screenExtent.Width = DeviceUnitToPixelUnit(oldWidth);
            screenExtent.Height = DeviceUnitToPixelUnit(oldHeight);
            return NativeMethods.Map_ConvertRectToMap(_nativeMap, screenExtent);
        }

        /// <summary>
        /// Returns NaN before initialization.
        /// </summary>
        public double ToMap(int screenDistance)
        {
            if (!((IIMap)this).IsInitialized)
            {
                return double.NaN;
            }
            return NativeMethods.Map_ConvertDistanceToMap(_nativeMap, DeviceUnitToPixelUnit(screenDistance));
        }

        /// <summary>
        /// Returns Point.Empty, the same value as the client origin, for a null or empty coordinate
        /// or an uninitialized map.
        /// </summary>
        public System.Drawing.Point ToClient(Geometries.Coordinate mapCoordinate)
        {
            if (mapCoordinate == null || mapCoordinate.IsEmpty || !((IIMap)this).IsInitialized)
            {
                return System.Drawing.Point.Empty;
            }
            System.Drawing.Point screenPoint = NativeMethods.Map_ConvertPointToScreen(_nativeMap, mapCoordinate.X, mapCoordinate.Y);

            screenPoint.X = (int)this.PixelUnitToDeviceUnit(screenPoint.X);
            screenPoint.Y = (int)this.PixelUnitToDeviceUnit(screenPoint.Y);

            return screenPoint;
        }

        /// <summary>
        /// Throws for a null extent. Returns Rectangle.Empty before initialization or for an empty
        /// extent. Each native pixel value is converted back to device units and truncated.
        /// </summary>
        public System.Drawing.Rectangle ToClient(Envelope extent)
        {
            if (extent == null)
            {
                throw new ArgumentNullException("extent");
            }
            if (!((IIMap)this).IsInitialized || extent.IsEmpty)
            {
                return System.Drawing.Rectangle.Empty;
            }
            System.Drawing.Rectangle screenRect = NativeMethods.Map_ConvertRectToScreen(_nativeMap, extent);


            int oldWidth = screenRect.Width;
            int oldHeight = screenRect.Height;
            screenRect.X = (int)this.PixelUnitToDeviceUnit(screenRect.X);
            screenRect.Y = (int)this.PixelUnitToDeviceUnit(screenRect.Y);
            screenRect.Width = (int)this.PixelUnitToDeviceUnit(oldWidth);
            screenRect.Height = (int)this.PixelUnitToDeviceUnit(oldHeight);

            return screenRect;

        }

        /// <summary>
        /// Returns -1 before initialization.
        /// </summary>
        public int ToClient(double mapDistance)
        {
            if (!((IIMap)this).IsInitialized)
            {
                return -1;
            }
            return (int)this.PixelUnitToDeviceUnit(NativeMethods.Map_ConvertDistanceToScreen(_nativeMap, ref mapDistance));
        }

        #endregion

        #region IMap Members


        /// <summary>
        /// Dispatcher.Invoke is synchronous: the caller blocks until the delegate has run on the UI
        /// thread, and its return value is passed back.
        /// </summary>
        public object Invoke(Delegate method, params object[] args)
        {
            return this.Dispatcher.Invoke(method, args);
        }

        #endregion

        #region IIMap Members

        NativeMapHandle IIMap.NativeMap
        {
            get
            {
                return _nativeMap;
            }
        }

        /// <summary>
        /// Initialized means the map has its own spatial reference and a live native handle. Reset
        /// clears the spatial reference to undo it.
        /// </summary>
        bool IIMap.IsInitialized
        {
            get
            {
                return this.SpatialReference != null && !_nativeMap.IsInvalid;
            }
        }

        #endregion

        #region IMap Members

        /// <summary>
        /// The new colour is always stored. It is passed to the native map, and PropertyChanged
        /// raised, only while the handle is valid.
        /// </summary>
        public System.Drawing.Color BackColor
        {

            get
            {
                return _color;
            }
            set
            {
                if (_color == value)
                {
                    return;
                }
                _color = value;
                if (_nativeMap.IsInvalid)
                {
                    return;
                }
                NativeMethods.Map_SetBackgroundColor(_nativeMap, new CoreColor(_color), false);
                RaisePropertyChanged("BackColor");
            }
        }
        #endregion
        #region IInvokeRequirements Members

        public bool InvokeRequired
        {
            get { return !this.Dispatcher.CheckAccess(); }
        }
        #endregion

        #region IMap Members


        /// <summary>
        /// Notifies before passing the value to the native map, so listeners are told even when the
        /// handle is invalid.
        /// </summary>
        public bool UseThreadedDrawing
        {
            get
            {
                return _useThreadedDrawing;
            }
            set
            {
                if (_useThreadedDrawing == value)
                {
                    return;
                }
                _useThreadedDrawing = value;
                this.RaisePropertyChanged("UseThreadedDrawing");
                if (this._nativeMap.IsInvalid)
                {
                    return;
                }
                NativeMethods.Map_SetUseThreadedDrawing(_nativeMap, _useThreadedDrawing);
            }
        }

        #endregion

        #region IMap Members

        /// <summary>
        /// After the native call, OnExtentChanged reloads _scale from the native map when the
        /// handle is valid, so the getter reports the native value. Before the native map exists,
        /// the stored value is what Initialize later applies.
        /// </summary>
        public double Scale
        {
            get { return _scale; }
            set
            {
                if (value == _scale)
                    return;

                _scale = value;

                this.RaisePropertyChanged("Scale");

                if (!_nativeMap.IsInvalid)
                    NativeMethods.Map_SetScale(_nativeMap, ref _scale);


                ((IIMap)this).OnExtentChanged();
            }
        }
        #endregion

        #region IMap Members

        public Unit Unit
        {
            get
            {
                if (this.SpatialReference != null)
                {
                    return this.SpatialReference.Unit;
                }
                return null;
            }
        }

        #endregion

        #region IMap Members

        /// <summary>
        /// Unlike Scale, a new angle does not go through OnExtentChanged; it raises
        /// RotationAngleChanged instead.
        /// </summary>
        public double RotationAngle
        {
            get
            {
                return _rotationAngle;
            }
            set
            {
                if (value == _rotationAngle)
                {
                    return;
                }
                _rotationAngle = value;
                this.RaisePropertyChanged("RotationAngle");
                if (!_nativeMap.IsInvalid)
                {
                    NativeMethods.Map_SetRotationAngle(_nativeMap, ref _rotationAngle);
                }
                this.OnRotationAngleChanged();
            }
        }

        #endregion

        #region IMap Members

        /// <summary>
        /// Assigned once in Map_Initialized with this control as owner.
        /// </summary>
        public MapLayerCollection MapLayers
        {
            get;
            private set;
        }

        #endregion

        #region IMap Members

        public bool IsValid
        {
            get
            {
                return ((this._nativeMap != null && !this._nativeMap.IsInvalid) && this._isValid);
            }
            // PropertyChanged and IsValidChanged fire only when the flag itself changes.
            private set
            {
                if (_isValid == value)
                {
                    return;
                }
                _isValid = value;
                this.RaisePropertyChanged("IsValid");
                this.OnIsValidChanged();
            }
        }

        #endregion

        #region IMap Members

        public SpatialReference SpatialReference
        {
            get;
            private set;
        }

        #endregion

        #region IMap Members

        public SnappingEnvironment SnappingEnvironment
        {
            get;
            private set;
        }

        #endregion

        #region IMap Members


        /// <summary>
        /// On becomes TwoByTwo antialiasing and off becomes None. Native code is updated only with
        /// a valid handle.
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
                {
                    return;
                }
                _antialiased = value;
                this.RaisePropertyChanged("UseAntialiasedDrawing");
                if (_nativeMap.IsInvalid)
                {
                    return;
                }
                NativeMethods.Map_SetAntialiasingFactor(_nativeMap, _antialiased ? AntiAliasingOption.TwoByTwo : AntiAliasingOption.None);
            }
        }

        #endregion

        public NavigationMode CurrentNavigationMode
        {
            get
            {
                return (NavigationMode)GetValue(CurrentNavigationModeProperty);
            }
            set
            {
                SetValue(CurrentNavigationModeProperty, value);
            }
        }

        /// <summary>
        /// In Pan and Recenter the rubber band has no outline. Every other mode draws it gray.
        /// </summary>
        private static void NavigationModeChanged(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            Map map = (Map)property;
            if (map != null)
            {
                switch (map.CurrentNavigationMode)
                {
                    case NavigationMode.Pan:
                    case NavigationMode.Recenter:
                        map.rubberBand1.Stroke = null;
                        break;
                    default:
                        map.rubberBand1.Stroke = Brushes.Gray;
                        break;
                }
            }
        }

        public bool EnableNavigationAnimations
        {
            get
            {
                return (bool)GetValue(EnableNavigationAnimationsProperty);
            }
            set
            {
                SetValue(EnableNavigationAnimationsProperty, value);
            }
        }

        public bool EnableMouseWheelNavigation
        {
            get
            {
                return (bool)GetValue(EnableMouseWheelNavigationProperty);
            }
            set
            {
                SetValue(EnableMouseWheelNavigationProperty, value);
            }
        }

        public UIElementCollection MapGraphicLayers
        {
            get { return this._MapGraphicLayers.Children; }
        }

        /// <summary>
        /// Accepts 0 to 200 inclusive and throws ArgumentException otherwise. The value is
        /// converted with the current _dpi. Example at 144 dpi: 6 gives 4. A tolerance of 0 makes a
        /// pan press show the snapshot at once.
        /// </summary>
        public int PanTolerance
        {
            get { return this._tolerance; }
            set
            {
                if (value < 0 || value > 200)
                    throw new ArgumentException("Invalid Tolerance value");

                this._dpiTolerance = this.PixelUnitToDeviceUnit(value);
                this._tolerance = value;
            }
        }

        #region MapCotrol Event Handlers

        /// <summary>
        /// Makes displayCanvas visible again after snapshot animations hid it. It then has the
        /// native map copy its offscreen image into the locked bitmap's back buffer. The finally
        /// block unlocks the bitmap and shows a frozen copy in image1. The first render after an
        /// extent change starts the fade-in.
        /// </summary>
        protected override void OnRender(DrawingContext drawingContext)
        {
            try
            {
                if (this.displayCanvas.Visibility != Visibility.Visible)
                    this.displayCanvas.Visibility = Visibility.Visible;

                if (_nativeMap.IsInvalid || null == _writeableBitmap)
                {
                    return;
                }

                _writeableBitmap.Lock();

                NativeMethods.Map_CopyOffscreenImage(_nativeMap, _writeableBitmap.BackBuffer, _writeableBitmap.BackBufferStride, -16776958, null, true);
            }
            finally
            {
                if (null != _writeableBitmap)
                {
                    _writeableBitmap.Unlock();
                    //WPF uses WPF based drawing so to perform the proper "paste" to
                    //the screen, we have go ahead and grab a frozen WriteableBitmap
                    //value and pass *that* up to the Image.Source, which will be the
                    //GdiBitmapSource to which our Native Code draws into.
                    image1.Source = _writeableBitmap.GetCurrentValueAsFrozen() as ImageSource;
                }
                base.OnRender(drawingContext);
                if (this._fadeInOnRender)
                {
                    this.StartFadeInStoryboard();
                    _fadeInOnRender = false;
                }
            }
        }


        /// <summary>
        /// Restarts the fade if it is already running. With navigation animations off, SkipToFill
        /// jumps it straight to its final values.
        /// </summary>
        private void StartFadeInStoryboard()
        {
            if (_isAnimationRunning)
            {
                this._fadeStoryboard.Stop(this);
            }
            _isAnimationRunning = true;
            this._fadeStoryboard.Begin(this, true);
            if (!this.EnableNavigationAnimations)
            {
                this._fadeStoryboard.SkipToFill(this);
            }
        }

        /// <summary>
        /// Clears the running flag and hides the snapshot and rubber band. displayCanvas itself is
        /// shown again by OnRender.
        /// </summary>
        private void FadeStoryboard_Completed(object sender, EventArgs e)
        {
            _isAnimationRunning = false;
            if (this.mapSnapshot.Visibility == Visibility.Visible)
            {
                this.mapSnapshot.Visibility = Visibility.Hidden;
            }
            if (this.rubberBand1.Visibility == Visibility.Visible)
            {
                this.rubberBand1.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Hides the zoom snapshot and rubber band. OnRender makes displayCanvas visible again.
        /// </summary>
        private void ScaleStoryboard_Completed(object sender, EventArgs e)
        {
            if (this.mapSnapshot.Visibility == Visibility.Visible)
            {
                this.mapSnapshot.Visibility = Visibility.Hidden;
            }
            if (this.rubberBand1.Visibility == Visibility.Visible)
            {
                this.rubberBand1.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Stopping the storyboard releases its hold on the ellipse's animated values.
        /// </summary>
        private void EllipseStoryboard_Completed(object sender, EventArgs e)
        {
            this.ellipse.Visibility = Visibility.Hidden;
            this._ellipseStoryboard.Stop(this);
        }

        /// <summary>
        /// Each size change reallocates the bitmap and resizes the native map.
        /// </summary>
        private void UserControl_SizeChanged(object sender, System.Windows.SizeChangedEventArgs e)
        {
            this.SetMapSize(e.NewSize);
        }

        /// <summary>
        /// Order matters here. The callbacks exist before Map_Create, and _dpi is read before
        /// SetMapSize, which converts with it. A default 300 by 300 size is used until the first
        /// SizeChanged. The storyboards are looked up by key and must exist in the control's
        /// resources, or the casts fail.
        /// </summary>
        private void Map_Initialized(object sender, System.EventArgs e)
        {
            this._MapGraphicLayers = new MapGraphicLayer(this);
            this.displayCanvas.Children.Add(this._MapGraphicLayers);
            this._renderProgressHandler = new NativeMethods.MapRenderProgressCallback(this.OnRenderProgress);
            this._graphicRenderingHandler = new NativeMethods.MapRenderingGraphicLayersCallback(this.OnRenderingGraphicLayers);
            this._nativeMap = NativeMethods.Map_Create(this._renderProgressHandler, this._graphicRenderingHandler);
            this._refreshOnDataChange = true;
            this._antialiased = true;
            // Set through the property after the handle exists, so the value is also passed to
            // native code; it is passed again in the block below.
            this.UseThreadedDrawing = true;
            this._synchronizationRefCount = 0;

            this.MapLayers = new MapLayerCollection(this);
            this.SnappingEnvironment = new SnappingEnvironment(this);
            if (!this._nativeMap.IsInvalid)
            {
                NativeMethods.Map_SetUseThreadedDrawing(this._nativeMap, this._useThreadedDrawing);
                NativeMethods.Map_SetDrawingEnabled(this._nativeMap, true);
                NativeMethods.Map_SetRotationAngle(this._nativeMap, ref this._rotationAngle);
                NativeMethods.Map_SetRefreshEnabled(this._nativeMap, this._refreshOnDataChange);
                NativeMethods.Map_SetBackgroundColor(this._nativeMap, new CoreColor(global::System.Drawing.Color.White), false);
                NativeMethods.Map_SetAntialiasingFactor(this._nativeMap, this._antialiased ? AntiAliasingOption.TwoByTwo : AntiAliasingOption.None);
            }
            _dpi = NativeMethods.GetDPI();

            this.SetMapSize(new System.Windows.Size(300, 300));

            this.CurrentNavigationMode = NavigationMode.None;
            this.EnableNavigationAnimations = true;
            this.EnableMouseWheelNavigation = true;

            _scalingStoryboard = (Storyboard)this.Resources["ScalingStoryboard"];
            _fadeStoryboard = (Storyboard)this.Resources["FadeStoryboard"];
            _opacityStoryboard = (Storyboard)this.Resources["OpacityStoryboard"];
            _ellipseStoryboard = (Storyboard)this.Resources["EllipseStoryboard"];
            _panStoryBoard = (Storyboard)this.Resources["panStoryBoard"];
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// finalizes this instance.
        /// </summary>
        ~Map()
        {
            Dispose(false);
        }

        /// <summary>
        /// Switches drawing off, then empties MapLayers before disposing each non-null layer, so no
        /// layer stays in the collection while it is disposed. Nulling _nativeMap makes a second
        /// call do nothing. Both paths, from Dispose and from the finalizer, do the same work.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_nativeMap != null)
            {
                NativeMethods.Map_SetDrawingEnabled(_nativeMap, false);
                _drawingDisableCounter = 0;

                if (this.MapLayers != null)
                {
                    List<MapLayer> list = new List<MapLayer>();
                    foreach (MapLayer layer in this.MapLayers)
                    {
                        if (layer != null)
                        {
                            list.Add(layer);
                        }
                    }

                    this.MapLayers.Clear();

                    foreach (IDisposable layer in list)
                    {
                        layer.Dispose();
                    }
                }

                _nativeMap.Dispose();
                _nativeMap = null;
            }
        }

        /// <summary>
        /// Suppresses the finalizer once the explicit dispose has run.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        /// <summary>
        /// Ignores None mode and multi-clicks. A running fade is cancelled here with native
        /// drawing, because OnRender may not run to finish it. Recenter acts on the press itself.
        /// The other modes record the press point, prepare a snapshot and capture the mouse, so
        /// moves and release still arrive outside the canvas.
        /// </summary>
        private void Map_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (this.CurrentNavigationMode == NavigationMode.None) return;
            if (e.ClickCount > 1) return;

            if (this._isAnimationRunning)
            {
                ((IIMap)this).StopDrawing();
                this._fadeStoryboard.Stop(this); //It's important to call this storyboard right here because OnRender may not get called to complete it!
                _isAnimationRunning = false;
            }

            this._ignoreTolerance = false;
            if (this.CurrentNavigationMode == NavigationMode.Recenter)
            {
                Point clickedPoint = e.GetPosition(this.mapcanvas);
                // ToMap returns null before initialization, and CenterAt ignores null.
                this.CenterAt(this.ToMap((int)clickedPoint.X, (int)clickedPoint.Y));
            }
            else
            {
                if (!this.mapcanvas.IsMouseCaptured)
                {
                    this._mouseLeftDownPoint = e.GetPosition(this.mapcanvas);
                    this._mouseLeftLastPoint = this._mouseLeftDownPoint;
                    // Both zoom modes snapshot into the rubber band at the press point and show
                    // the dimming rectangle. MouseMove then sizes the band.
                    if (this.CurrentNavigationMode == NavigationMode.ZoomIn)
                    {
                        this.CreateSnapShot(new System.Windows.Size(_writeableBitmap.Width, _writeableBitmap.Height), this.rubberBand1);
                        this.SetCanvasPosition(this.rubberBand1, this._mouseLeftDownPoint.X, this._mouseLeftDownPoint.Y);
                        this.dimmingRectangle.Visibility = Visibility.Visible;
                        e.Handled = true;
                    }
                    else if (this.CurrentNavigationMode == NavigationMode.ZoomOut)
                    {
                        this.CreateSnapShot(new System.Windows.Size(_writeableBitmap.Width, _writeableBitmap.Height), this.rubberBand1);
                        this.SetCanvasPosition(this.rubberBand1, this._mouseLeftDownPoint.X, this._mouseLeftDownPoint.Y);
                        this.dimmingRectangle.Visibility = Visibility.Visible;
                        e.Handled = true;
                    }
                    else if (this.CurrentNavigationMode == NavigationMode.Pan)
                    {
                        this.CreateSnapShot(new System.Windows.Size(_writeableBitmap.Width, _writeableBitmap.Height), this.mapSnapshot);
                        // With zero tolerance the snapshot replaces the live canvas at once. Both
                        // offsets are zero here because the last point equals the press point.
                        if (this.PanTolerance == 0)
                        {
                            this.SetPanAnimaitonValues(_mouseLeftLastPoint.X - _mouseLeftDownPoint.X, _mouseLeftLastPoint.Y - _mouseLeftDownPoint.Y, new Duration(TimeSpan.FromMilliseconds(0.0001)));
                            this.BeginStoryboard(this._panStoryBoard, HandoffBehavior.Compose);
                            mapSnapshot.Visibility = Visibility.Visible;
                            displayCanvas.Visibility = Visibility.Hidden;
                        }
                    }
                    this.mapcanvas.CaptureMouse();

                }
            }
        }

        /// <summary>
        /// Runs only while mapcanvas holds the capture. The drag rectangle is normalized. Example:
        /// press at (200,100) and pointer at (150,160) give x 150, y 100, width 50, height 60.
        /// </summary>
        private void Map_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (this.CurrentNavigationMode == NavigationMode.None || this.CurrentNavigationMode == NavigationMode.Recenter) return;
            if (this.mapcanvas.IsMouseCaptured)
            {
                this._mouseLeftLastPoint = e.GetPosition(this.mapcanvas);
                double rectangleWidth = System.Math.Abs(_mouseLeftDownPoint.X - _mouseLeftLastPoint.X);
                double rectangleHeight = System.Math.Abs(_mouseLeftDownPoint.Y - _mouseLeftLastPoint.Y);
                double rectangleX = System.Math.Min(_mouseLeftDownPoint.X, _mouseLeftLastPoint.X);
                double rectangleY = System.Math.Min(_mouseLeftDownPoint.Y, _mouseLeftLastPoint.Y);
                switch (this.CurrentNavigationMode)
                {
                    case NavigationMode.ZoomIn:
                        {
                            rubberBand1.Visibility = Visibility.Visible;
                            ((VisualBrush)rubberBand1.Fill).Viewbox = new System.Windows.Rect(rectangleX, rectangleY, rectangleWidth, rectangleHeight);
                            rubberBand1.Width = rectangleWidth;
                            rubberBand1.Height = rectangleHeight;
                            Canvas.SetLeft(rubberBand1, rectangleX);
                            Canvas.SetTop(rubberBand1, rectangleY);
                            e.Handled = true;
                            break;
                        }
                    case NavigationMode.ZoomOut:
                        {
                            rubberBand1.Visibility = Visibility.Visible;
                            ((VisualBrush)rubberBand1.Fill).Viewbox = new System.Windows.Rect(0, 0, this.mapcanvas.ActualWidth, this.mapcanvas.ActualHeight);
                            rubberBand1.Width = rectangleWidth;
                            rubberBand1.Height = rectangleHeight;
                            Canvas.SetLeft(rubberBand1, rectangleX);
                            Canvas.SetTop(rubberBand1, rectangleY);
                            e.Handled = true;
                            break;
                        }
                    case NavigationMode.Pan:
                        {
                            if (!this.CanPan(_mouseLeftDownPoint, _mouseLeftLastPoint))
                                return;


                            //It's important to begin the animation first with a near-zero Duration as after several rapid 
                            //drag rects, we get this whole Storyboard end invalid pan before it renders under the radar (sometimes)
                            this._ignoreTolerance = true;

                            // Offsets are always measured from the press point, not from the
                            // previous move, so composing each new animation replaces the earlier
                            // target.
                            SetPanAnimaitonValues(_mouseLeftLastPoint.X - _mouseLeftDownPoint.X, _mouseLeftLastPoint.Y - _mouseLeftDownPoint.Y, new Duration(TimeSpan.FromMilliseconds(0.0001)));
                            this.BeginStoryboard(this._panStoryBoard, HandoffBehavior.Compose);

                            mapSnapshot.Visibility = Visibility.Visible;
                            displayCanvas.Visibility = Visibility.Hidden;

                            SetPanAnimaitonValues(_mouseLeftLastPoint.X - _mouseLeftDownPoint.X, _mouseLeftLastPoint.Y - _mouseLeftDownPoint.Y, new Duration(TimeSpan.FromMilliseconds(200)));
                            this.BeginStoryboard(this._panStoryBoard, HandoffBehavior.Compose);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Ignores None, Recenter and multi-clicks. While an animated fade is running, the release
        /// only frees the capture and no navigation happens. The finally block releases capture on
        /// every path, including the early return for a pan under tolerance.
        /// </summary>
        private void Map_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (this.CurrentNavigationMode == NavigationMode.None || this.CurrentNavigationMode == NavigationMode.Recenter) return;
            if (e.ClickCount > 1) return;
            if (EnableNavigationAnimations && _isAnimationRunning)
            {
                if (this.mapcanvas.IsMouseCaptured)
                {
                    this.mapcanvas.ReleaseMouseCapture();
                }
                return;
            }
            try
            {
                if (this.mapcanvas.IsMouseCaptured)
                {
                    switch (this.CurrentNavigationMode)
                    {
                        case NavigationMode.ZoomIn:
                            {
                                this.dimmingRectangle.Visibility = Visibility.Hidden;
                                VisualBrush rubberbandVisualBrush = (VisualBrush)rubberBand1.Fill;
                                rubberBand1.Visibility = Visibility.Hidden;
                                // If the mouse never moved, the Viewbox still holds the full-size
                                // box set by CreateSnapShot, so the request covers the whole
                                // canvas.
                                this.ZoomIn(new System.Windows.Rect((int)rubberbandVisualBrush.Viewbox.X,
                                    (int)rubberbandVisualBrush.Viewbox.Y,
                                    (int)rubberbandVisualBrush.Viewbox.Width,
                                    (int)rubberbandVisualBrush.Viewbox.Height));
                                break;
                            }
                        case NavigationMode.ZoomOut:
                            {
                                this.dimmingRectangle.Visibility = Visibility.Hidden;
                                VisualBrush rubberbandVisualBrush = (VisualBrush)rubberBand1.Fill;
                                rubberBand1.Visibility = Visibility.Hidden;
                                // Uses the rubber band's canvas position and size, which MouseMove
                                // set to the dragged rectangle.
                                this.ZoomOut(new System.Windows.Rect((int)System.Windows.Controls.Canvas.GetLeft(rubberBand1),
                                    (int)System.Windows.Controls.Canvas.GetTop(rubberBand1),
                                    (int)rubberBand1.Width,
                                    (int)rubberBand1.Height));
                                break;
                            }
                        case NavigationMode.Pan:
                            {
                                int deltaX = (int)(this._mouseLeftLastPoint.X - this._mouseLeftDownPoint.X);
                                int deltaY = (int)(this._mouseLeftLastPoint.Y - this._mouseLeftDownPoint.Y);
                                // CanPan uses the squared distance, so swapping the two points
                                // gives the same answer.
                                if (!this.CanPan(this._mouseLeftLastPoint, this._mouseLeftDownPoint))
                                {
                                    if (this.displayCanvas.Visibility != Visibility.Visible)
                                        this.displayCanvas.Visibility = Visibility.Visible;
                                    if (mapSnapshot.Visibility != Visibility.Hidden)
                                        this.mapSnapshot.Visibility = Visibility.Hidden;
                                    return;
                                }
                                else
                                    this.Pan(deltaX, deltaY);
                                break;

                            }
                    }
                }
            }
            finally
            {
                if (this.mapcanvas.IsMouseCaptured)
                {
                    this.mapcanvas.ReleaseMouseCapture();
                }
            }
        }

        /// <summary>
        /// Wheel notches set the zoom factor. Example: +120 gives 1 + 0.2 = 1.2 and zooms in; -240
        /// gives 1 - 0.4 * -1 = 1.4 and zooms out. The step is capped at 0.8, reached at a delta of
        /// 480, so the largest factor is 1.8. A delta of 0 goes to ZoomOut with factor 1.
        /// </summary>
        private void Map_MouseWheel(object sender, System.Windows.Input.MouseWheelEventArgs e)
        {
            if (!this.EnableMouseWheelNavigation) return;
            //get coordinates of mouse position relative to the image
            Point point = e.GetPosition(this.displayCanvas);
            double factor = double.MinValue;
            //zoom in on one level
            if (e.Delta > 0)
            {
                factor = 1.0D + System.Math.Min(System.Math.Abs(e.Delta) / 600.0D, 0.8) * System.Math.Sign(e.Delta);
            }
            //zoom out one level
            else
            {
                factor = 1 - System.Math.Min(System.Math.Abs(e.Delta) / 600.0D, 0.8) * System.Math.Sign(e.Delta);
            }
            if (factor != double.MinValue && this.EnableNavigationAnimations)
            {
                // Resets any pan offset before the zoom. The ellipse is then centred on the
                // pointer and its storyboard marks where the zoom happens.
                this.SetPanAnimaitonValues(0, 0, new Duration(TimeSpan.FromMilliseconds(0.0001)));
                this.BeginStoryboard(this._panStoryBoard, HandoffBehavior.Compose);
                ellipse.Visibility = Visibility.Visible;
                Canvas.SetLeft(ellipse, point.X - ellipse.Width * 0.5);
                Canvas.SetTop(ellipse, point.Y - ellipse.Height * 0.5);
                this._ellipseStoryboard.Begin(this, HandoffBehavior.Compose, true);
            }
            //zoom based on the size in the factor variable
            if (e.Delta > 0)
            {
                this.ZoomIn(point, factor);
            }
            else
            {
                this.ZoomOut(point, factor);
            }


        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Does nothing when there are no subscribers.
        /// </summary>
        private void RaisePropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

    }
}
