namespace ESRI.ArcGIS.Mobile.Sketch
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    using ESRI.ArcGIS.Mobile.Geometries;
    using ESRI.ArcGIS.Mobile.MapActions;

    using TextAlignment = ESRI.ArcGIS.Mobile.TextAlignment;
    using Point = System.Drawing.Point;
    using Rectangle = System.Drawing.Rectangle;
    using Size = System.Drawing.Size;
    using Font = System.Drawing.Font;
    using FontStyle = System.Drawing.FontStyle;
    using Color = System.Drawing.Color;
    using System.Windows.Forms.Design;
    using System.Drawing.Design;

    /// <summary>
    /// Base class for all sketch tools.
    /// </summary>
    public abstract class SketchTool : MapAction
    {
        private const int DefaultLineWidth = 2;
        private const int SemiTransparency = 50;
        private const int TotalTransparency = 100;
        private const int Opaque = 0;
        private const int DefaultTolerance = 10;   // in pixels; default tolerance when no snapping environment is available.

        #region Private Members

        /// <summary>
        /// Used only to get a Graphics for MeasureString when text is sized outside a paint pass.
        /// Its 10x10 size does not affect the measurement.
        /// </summary>
        readonly Image _dummyImage = new Bitmap(10, 10);

        Envelope _previousInvalidExtent;
        Coordinate _feedbackCoordinate;
        SnappingResult _snappingResult;
        Symbol _feedbackPointSymbol;
        Symbol _feedbackLineSymbol;
        Font _feedbackFont;
        string _segmentLength;
        string _snappingTip;

        /// <summary>
        /// Tick count of the previous arrow-key press. It tells a held or quickly repeated key from
        /// a single press.
        /// </summary>
        int _lastTick;

        private string _sketchToolName;
        private Color _feedbackTextColor;
        private Color _feedbackHaloColor;
        private bool _useSnappingEnvironment;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SketchTool"/> class.
        /// </summary>
        /// <param name="name">
        /// The name of the sketch tool.
        /// </param>
        protected SketchTool(string name) : base(true)
        {
            // base(true) asks MapAction to hook the map's Paint event.
            SketchToolName = name;
            // Initialize the font.
            Font = new Font("Tahoma", 12.0f, FontStyle.Regular);

            #region Initialize the feedback symbols

            var paintOper = new PointPaintOperation(Color.Black, DefaultLineWidth,
                                                      0, Color.Gray, SemiTransparency, DefaultTolerance,
                                                      PointPaintStyle.Square);
            _feedbackLineSymbol = new Symbol(paintOper);

            // Initialize the feedback point symbol.
            paintOper = new PointPaintOperation(Color.White, 4,
                                                      0, Color.White, TotalTransparency, DefaultTolerance,
                                                      PointPaintStyle.Circle);
            _feedbackPointSymbol = new Symbol(paintOper);

            // Initialize the feedback point symbol.
            paintOper = new PointPaintOperation(Color.Black, DefaultLineWidth,
                                                      0, Color.Black, TotalTransparency, DefaultTolerance,
                                                      PointPaintStyle.Circle);
            // Added after the wider white circle, so the point symbol holds a black circle layered
            // over a white one and shows on light and dark backgrounds.
            _feedbackPointSymbol.Add(paintOper);

            // Initialize the feedback text properties
            FeedbackTextColor = Color.Black;
            FeedbackHaloColor = Color.Transparent;
            #endregion
        }

        /// <summary/>
        protected override void Dispose(bool disposing)
        {
            // base.Dispose runs in finally, so the component is disposed even if a symbol or the
            // font throws while disposing. The fields are set to null so a second Dispose skips
            // them.
            try
            {
                if (disposing)
                {
                    if (_feedbackLineSymbol != null)
                        _feedbackLineSymbol.Dispose();
                    _feedbackLineSymbol = null;

                    if (_feedbackPointSymbol != null)
                        _feedbackPointSymbol.Dispose();
                    _feedbackPointSymbol = null;

                    if (_feedbackFont != null)
                        _feedbackFont.Dispose();
                    _feedbackFont = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #endregion

        #region Sketch Tool Properties

        /// <summary>
        /// The name of the SketchTool.
        /// </summary>
        public string SketchToolName
        {
            get { return _sketchToolName; }
            private set { _sketchToolName = value; }
        }

        /// <summary>
        /// Symbol used to draw the feedback display when a map sketch tool is active.
        /// </summary>
        public Symbol FeedbackLineSymbol
        {
            get { return _feedbackLineSymbol; }
        }

        /// <summary>
        /// Symbol used to draw the feedback display when a map sketch tool is active.
        /// </summary>
        public Symbol FeedbackPointSymbol
        {
            get { return _feedbackPointSymbol; }
        }

        /// <summary>
        /// Font of the text for status information.
        /// </summary>
        public Font Font
        {
            get
            {
                return _feedbackFont;
            }
            set
            {
                // Assigning the current font again must return here, or the font would be disposed
                // and then kept. The tool disposes any font it replaces, so a caller should not
                // dispose or share a font after handing it to this setter.
                if (_feedbackFont == value)
                    return;
                if (_feedbackFont != null)
                    _feedbackFont.Dispose();
                _feedbackFont = value;
            }
        }

        /// <summary>
        /// ResetFont and ShouldSerializeFont follow the Windows Forms designer naming pattern for
        /// the Font property. The default is Tahoma 12 regular.
        /// </summary>
        private void ResetFont()
        {
            if (_feedbackFont != null)
                _feedbackFont.Dispose();
            _feedbackFont = new Font("Tahoma", 12.0f, FontStyle.Regular);
        }

        private bool ShouldSerializeFont()
        {
            using (var font1 = new Font("Tahoma", 12.0f, FontStyle.Regular))
            {
                // Font.Equals compares family, size, style and unit rather than the instance, so a
                // separately created default font compares equal.
                return !font1.Equals(_feedbackFont);
            }
        }

        /// <summary>
        /// Specifies the color of the text.
        /// </summary>
        public Color FeedbackTextColor
        {
            get { return _feedbackTextColor; }
            set { _feedbackTextColor = value; }
        }

        private void ResetFeedbackTextColor()
        {
            FeedbackTextColor = Color.Black;
        }

        private bool ShouldSerializeFeedbackTextColor()
        {
            return FeedbackTextColor != Color.Black;
        }

        /// <summary>
        /// Specifies the color of text halo.
        /// </summary>
        public Color FeedbackHaloColor
        {
            get { return _feedbackHaloColor; }
            set { _feedbackHaloColor = value; }
        }

        private void ResetFeedbackHaloColor()
        {
            FeedbackHaloColor = Color.Transparent;
        }

        private bool ShouldSerializeFeedbackHaloColor()
        {
            return FeedbackHaloColor != Color.Transparent;
        }
        /// <summary>
        /// Specifies whether to use the snapping environment.
        /// </summary>
        protected bool UseSnappingEnvironment
        {
            get { return _useSnappingEnvironment; }
            set { _useSnappingEnvironment = value; }
        }

        #endregion

        #region Map Action Properties

        /// <summary>
        /// Specifies if the layer is valid.
        /// </summary>
        protected bool IsValid
        {
            get
            {
                return this.Map != null && this.Map.IsValid && this.SketchGraphicLayer != null && this.SketchGraphicLayer.Geometry != null;
            }
        }

        #endregion

        #region Feedback Members

        /// <summary>
        /// The SketchGraphicLayer under focus.
        /// </summary>
        public SketchGraphicLayer SketchGraphicLayer { get; private set; }

        /// <summary>
        /// The Geometry being built.
        /// </summary>
        protected Geometry Geometry { get; private set; }

        /// <summary>
        /// Can we draw feedback now.
        /// </summary>
        protected virtual bool CanDrawFeedback { get; set; }

        /// <summary>
        /// Check the tool state and update the feedback drawing.
        /// </summary>
        private void UpdateFeedbackStatus()
        {
            // Check to see if we can draw some feedback
            CanDrawFeedback = Active && SketchGraphicLayer != null && Map != null;
            // CanDrawFeedback must be set first, because InvalidateMap returns at once while it is
            // false.
            InvalidateMap();
            // Recentres the cursor, which may snap it and invalidate the map again.
            ResetFeedbackCoordinate();
        }

        /// <summary>
        /// Reset the the feedback coordinate to a coordinate that is visible in the current extent.
        /// </summary>
        protected void ResetFeedbackCoordinate()
        {
            // Needs a valid map and a sketch layer with geometry; otherwise the coordinate keeps
            // its old value.
            if (!IsValid)
                return;

            if (Active)
            {
                Point screenPoint;
                Rectangle rect = this.Map.ClientRectangle;
                // Centre of the client area. For example, a 240 by 320 client gives pixel (120,
                // 160).
                screenPoint = new Point(rect.Width >> 1,
                                        Map.ClientRectangle.Height >> 1);
                FeedbackCoordinate = Map.ToMap(screenPoint);
            }
            else
                FeedbackCoordinate = null;

            InvalidateMap();
        }

        private void OnSketchGeometrySet(object sender, EventArgs e)
        {
            // Unhooks the old geometry before replacing it, so a geometry no longer in the layer
            // stops triggering repaints. When the layer still holds the same geometry nothing is
            // re-subscribed, so the handler is not added twice.
            if (Geometry != SketchGraphicLayer.Geometry && Geometry != null)
            {
                Geometry.CurrentCoordinateIndexChanged -= OnSketchGeometryCurrentCoordinateChanged;
                Geometry = null;
            }
            if (Geometry == null)
            {
                Geometry = SketchGraphicLayer.Geometry;
                if (Geometry != null)
                    Geometry.CurrentCoordinateIndexChanged += OnSketchGeometryCurrentCoordinateChanged;
            }
            UpdateFeedbackStatus();
        }

        private void OnSketchGeometryCurrentCoordinateChanged(object sender, EventArgs e)
        {
            InvalidateMap();
        }

        /// <summary>
        /// To store what we have collected so far and change the active state of the SketchTool.
        /// </summary>
        /// <param name="active">
        /// The active state of the SketchTool.
        /// </param>
        protected override void OnActiveChanged(bool active)
        {
            // Active already holds the new value here, so CanDrawFeedback reflects it. The
            // feedback is updated before the base raises Activated or Deactivated.
            UpdateFeedbackStatus();
            base.OnActiveChanged(active);
        }

        /// <summary>
        /// Raises when the map is set.
        /// </summary>
        /// <param name="map">
        /// The map.
        /// </param>
        protected override void OnSetMap(Map map)
        {
            // MapAction.SetMap calls this before changing Map, so this.Map is still the previous
            // map and map is the new one.
            if (this.Map != null)
            {
                this.Map.MapGraphicLayerCollectionChanged -= MapGraphicLayersListChanged;
                DetachFromSketchGraphicLayer();
            }

            if (map != null)
            {
                AttachToSketchGraphicLayer(map);
                map.MapGraphicLayerCollectionChanged += MapGraphicLayersListChanged;
            }

            UpdateFeedbackStatus();
            base.OnSetMap(map);
        }

        private void AttachToSketchGraphicLayer(Map map)
        {
            SketchGraphicLayer = null;

            if (map == null)
                return;

            // Only the first SketchGraphicLayer in the collection is tracked.
            SketchGraphicLayer = (SketchGraphicLayer)map.MapGraphicLayers.GetFirstLayerOfType(typeof(SketchGraphicLayer));
            if (SketchGraphicLayer == null)
                return;

            Geometry = SketchGraphicLayer.Geometry;
            if (Geometry != null)
                Geometry.CurrentCoordinateIndexChanged += OnSketchGeometryCurrentCoordinateChanged;
            SketchGraphicLayer.GeometrySet += OnSketchGeometrySet;
            InvalidateMap();
        }

        private void DetachFromSketchGraphicLayer()
        {
            if (this.SketchGraphicLayer == null)
                return;

            SketchGraphicLayer.GeometrySet -= OnSketchGeometrySet;
            if (Geometry != null)
                Geometry.CurrentCoordinateIndexChanged -= OnSketchGeometryCurrentCoordinateChanged;
            Geometry = null;
            SketchGraphicLayer = null;
        }

        private void MapGraphicLayersListChanged(object sender, EventArgs e)
        {
            if (SketchGraphicLayer != null)
            {
                // Keeps the current layer while it is still in the collection. Otherwise it
                // detaches and looks for the first sketch layer again, which also picks up a layer
                // added after the map was set.
                if (this.Map.MapGraphicLayers.Contains(SketchGraphicLayer))
                    return;
                DetachFromSketchGraphicLayer();
            }
            AttachToSketchGraphicLayer(this.Map);
        }
        #endregion

        #region Sketch Tool Members

        /// <summary>
        /// Gets the nearest coordinate on a geometry to the specified input coordinate.
        /// </summary>
        /// <param name="coordinate">
        /// The input coordinate. Once the method has executed, this coordinate is set to the nearest coordinate.
        /// </param>
        /// <param name="partIndex">
        /// Index of the part which contains the <paramref name="coordinate"/>.
        /// </param>
        /// <param name="segmentIndex">
        /// Index of the segment which contains the <paramref name="coordinate"/>.
        /// </param>
        internal void SnapToNearestCoordinate(Coordinate coordinate, ref int partIndex, ref int segmentIndex)
        {
            // Check that we have a valid geometry.
            if (Geometry == null || Geometry.IsEmpty)
                return;

            // The tolerance comes from the snapping environment only when that environment is
            // active. Otherwise it is DefaultTolerance, 10 pixels, converted to map units.
            double tolInMapUnits = 0;
            if (this.Map.SnappingEnvironment == null)
            {
                // If there is no Snapping Environment obtained the tolerance in pixels.
                tolInMapUnits = this.Map.ToMap(DefaultTolerance);
            }
            else
            {
                tolInMapUnits = this.Map.SnappingEnvironment.Active ? this.Map.SnappingEnvironment.ToleranceInMapUnits : this.Map.ToMap(DefaultTolerance);
            }


            // Tolerance in map units, squared.
            double tol = Math.Pow(tolInMapUnits, 2d) * 0.5;
            var nearestCoordinate = new Coordinate();

            // Defaults.
            partIndex = -1;
            // -1 in both indices means nothing was snapped.
            segmentIndex = -1;

            // Derive the search tolerance
            double distance = 0d;
            Geometry.GetNearestCoordinate(coordinate, nearestCoordinate, ref partIndex, ref segmentIndex, ref distance);
            // The coordinate is changed in place only when the distance is within tol; for
            // example, tolInMapUnits 4 gives tol = 16 * 0.5 = 8. Otherwise it is left unchanged
            // and both indices report -1.
            if (distance <= tol)
                coordinate.Assign(nearestCoordinate);
            else
                partIndex = segmentIndex = -1;
        }

        /// <summary>
        /// Gets the nearest vertex on a geometry to the specified input coordinate.
        /// </summary>
        /// <param name="coordinate">
        /// The input coordinate. Once the method has executed, this coordinate is set to the nearest vertex.
        /// </param>
        /// <param name="partIndex">
        /// Index of the part which contains the <paramref name="coordinate"/>.
        /// </param>
        /// <param name="vertexIndex">
        /// Index of the vertex .
        /// </param>
        protected void SnapToNearestVertex(Coordinate coordinate, ref int partIndex, ref int vertexIndex)
        {
            if (coordinate == null)
                return;

            // Check that we have a valid geometry.
            if (Geometry == null || Geometry.IsEmpty)
                return;

            double tolInMapUnits = 0;
            if (this.Map.SnappingEnvironment == null)
            {
                // If there is no Snapping Environment obtained the tolerance in pixels.
                tolInMapUnits = this.Map.ToMap(DefaultTolerance);
            }
            else
            {

                tolInMapUnits = this.Map.SnappingEnvironment.Active ? this.Map.SnappingEnvironment.ToleranceInMapUnits : this.Map.ToMap(DefaultTolerance);
            }

            // Tolerance in map units, squared. 
            double tol = Math.Pow(tolInMapUnits, 2d) * 0.5;

            var nearestVertex = new Coordinate();
            // Defaults.
            partIndex = -1;
            vertexIndex = -1;
            // Starts at MaxValue so that any vertex found is nearer.
            double sqDistance = Double.MaxValue;

            // When no vertex is found, the coordinate is left unchanged and both indices stay -1.
            if (!Geometry.GetNearestVertex(coordinate, nearestVertex, ref partIndex, ref vertexIndex, ref sqDistance))
                return;

            if (sqDistance <= tol)
                coordinate.Assign(nearestVertex);
            else
                partIndex = vertexIndex = -1;
        }

        /// <summary>
        /// The feedback coordinate; snapped when the snapping environment is used.
        /// </summary>
        protected Coordinate FeedbackCoordinate
        {
            get { return _feedbackCoordinate; }
            set
            {
                // The value is stored before snapping. Snapping only refreshes _snappingResult and
                // does not replace the stored coordinate. A null value skips snapping, so the
                // previous snapping result stays in place.
                _feedbackCoordinate = value;
                if (value == null)
                    return;
                if (UseSnappingEnvironment)
                    SnapFeedbackCoordinate();
            }
        }


        protected bool SnappingEnvironmentActive
        {
            // False when there is no map or the map has no snapping environment.
            get { return SnappingEnvironment != null && SnappingEnvironment.Active; }
        }

        protected SnappingEnvironment SnappingEnvironment
        {
            get
            {
                if (Map == null)
                    return null;
                return Map.SnappingEnvironment;
            }
        }

        /// <summary>
        /// Call this method on setting the SketchGraphicLayer
        /// Overridden by the subclasses.
        /// </summary>
        /// <param name="sketch"></param>
        protected virtual void OnSketchSet(SketchGraphicLayer sketch)
        {
        }

        /// <summary>
        /// Draws feeding back depending on the specified "FeedbackMode".
        /// </summary>
        /// <param name="display">
        /// The display which owns the Graphics to use to draw the sketch feedback.
        /// </param>
        /// <param name="useToleranceFeedback">
        ///  Indicates whether to draw tolerance feedback.
        /// </param>
        /// <param name="lineFeedback">
        /// Indicates whether to draw line feedback.
        /// </param>
        protected void DrawFeedback(Display display, bool useToleranceFeedback, bool lineFeedback)
        {
            // Checked before the display argument, so a null display is not reported while
            // feedback is disabled.
            if (!CanDrawFeedback)
                return;

            if (display == null)
                throw new ArgumentNullException("display");

            // If the feedback coordinate is empty, quit drawing
            if (FeedbackCoordinate == null || FeedbackCoordinate.IsEmpty)
                return;

            // The cursor is drawn even when lineFeedback is false.
            DrawPositionFeedback(display, useToleranceFeedback);

            if (!lineFeedback)
                return;

            if (Geometry == null)
                return;

            // Draws a line to the cursor from each anchor the subclass returns; a null anchor
            // draws no line.
            Coordinate c1 = GetFirstAnchorCoordinate();
            Coordinate c2 = GetSecondAnchorCoordinate();
            if (c1 != null)
                FeedbackLineSymbol.DrawLine(display, c1, FeedbackCoordinate);
            if (c2 != null)
                FeedbackLineSymbol.DrawLine(display, c2, FeedbackCoordinate);
            // DrawSegmentLength and DrawSnappingTips draw the text computed by the last
            // InvalidateMap call, so they show nothing until the map has been invalidated.
            if (Map.SnappingEnvironment.ShowSegmentLength)
                DrawSegmentLength(display);
            if (Map.SnappingEnvironment.ShowTips)
                DrawSnappingTips(display);
        }

        /// <summary>
        /// Refreshes the feedback and redraws the feedback.
        /// </summary>
        protected void InvalidateMap()
        {
            if (!CanDrawFeedback)
                return;

            // The finally block runs on every early return. Each call therefore repaints the union
            // of the previous and current feedback extents, erasing the old cursor and drawing the
            // new one.
            Envelope invalidExtent = null;
            try
            {
                if (FeedbackCoordinate == null || FeedbackCoordinate.IsEmpty)
                    return;

                invalidExtent = GetInvalidExtent();

                // If we don't have a geometry, return
                if (Geometry == null)
                    return;

                // If the geometry is multipoint or point, there is no line to track
                if (Geometry.GeometryType == GeometryType.Multipoint ||
                    Geometry.GeometryType == GeometryType.Point)
                    return;

                // If we don't have a current part, we've got nothing to track
                if (Geometry.CurrentPart == null)
                    return;

                Coordinate c1 = GetFirstAnchorCoordinate();
                Coordinate c2 = GetSecondAnchorCoordinate();
                // Includes the anchors so the lines from them to the cursor are repainted as well.
                if (c1 != null)
                    invalidExtent.Union(c1);
                if (c2 != null)
                    invalidExtent.Union(c2);
            }
            finally
            {
                // paintExtent may be the stored envelope itself; it is overwritten with the
                // current extent just below.
                Envelope paintExtent;
                if (_previousInvalidExtent != null)
                    paintExtent = _previousInvalidExtent;
                else
                    paintExtent = new Envelope();

                paintExtent.Union(invalidExtent);
                this.Map.Invalidate(paintExtent);


                // Keeps the current extent so that the next call also repaints where the feedback
                // is now.
                if (_previousInvalidExtent != null)
                    _previousInvalidExtent.Initialize(invalidExtent);
                else
                    _previousInvalidExtent = invalidExtent;
            }
        }
        #endregion

        #region Overrides

        /// <summary>
        /// Raises the <see cref="Map.KeyDown"/> event.
        /// </summary>
        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            try
            {
                #region Key Handling
                // TickCount wraps, but int subtraction in an unchecked context still gives the
                // right elapsed time across the wrap.
                int tick = Environment.TickCount;
                int deltaTick = tick - _lastTick;
                _lastTick = tick;

                int deltaPixels = 1;
                // Presses less than 150 ms apart move the cursor 8 pixels; other presses move it 1
                // pixel.
                if (deltaTick < 150)
                {
                    deltaPixels = 8;
                }


                Rectangle rect = this.Map.ClientRectangle;
                Envelope extent = this.Map.GetExtent();

                Point currentLocation = GetCurrentLocation();


                switch (e.KeyCode)
                {
                    case Keys.Left:

                        currentLocation.X -= deltaPixels;

                        // At the left edge the map is recentred on its left border, panning by
                        // half a width. The cursor moves right by half the client width to stay on
                        // the same map position; for example, with width 240 a cursor at x 0
                        // becomes x 120.
                        if (currentLocation.X <= rect.Left)
                        {
                            extent.CenterAt(extent.XMin, extent.YCenter);
                            this.Map.SetExtent(extent);

                            currentLocation.X += (rect.Width >> 1);
                        }

                        break;


                    case Keys.Right:

                        currentLocation.X += deltaPixels;

                        if (currentLocation.X >= rect.Right)
                        {
                            extent.CenterAt(extent.XMax, extent.YCenter);
                            this.Map.SetExtent(extent);

                            currentLocation.X -= (rect.Width >> 1);
                        }

                        break;

                    case Keys.Up:

                        currentLocation.Y -= deltaPixels;

                        if (currentLocation.Y <= rect.Top)
                        {
                            extent.CenterAt(extent.XCenter, extent.YMax);
                            this.Map.SetExtent(extent);

                            // Vertical panning works the same way, using half the client height.
                            currentLocation.Y += (rect.Height >> 1);
                        }

                        break;

                    case Keys.Down:

                        currentLocation.Y += deltaPixels;

                        if (currentLocation.Y >= rect.Bottom)
                        {
                            extent.CenterAt(extent.XCenter, extent.YMin);
                            this.Map.SetExtent(extent);

                            currentLocation.Y -= (rect.Height >> 1);
                        }

                        break;


                    // Other keys leave the cursor and the map untouched, and the finally block
                    // still passes the key to the base.
                    default:
                        // Do not invalidate the map if unrecognized key
                        return;
                }

                // Invalidated both before and after moving, so the old and new cursor areas are
                // repainted.
                InvalidateMap();

                // Setting the location goes through FeedbackCoordinate, which snaps it when the
                // snapping environment is used.
                SetCurrentLocation(currentLocation);
                InvalidateMap();

                #endregion // End Key Handling
            }
            catch (System.Exception)
            {
            }
            finally
            {
                // Runs in finally, so the base handler receives every key, including unrecognised
                // ones and those whose handling threw.
                base.OnMapKeyDown(e);
            }
        }
        #endregion

        #region Implementaion

        private void SnapFeedbackCoordinate()
        {
            if (!SnappingEnvironmentActive)
                return;

            // Snap may return null; GetSnappingTipInvalidExtent treats null as no tip.
            _snappingResult = SnappingEnvironment.Snap(FeedbackCoordinate);
        }

        private Point GetCurrentLocation()
        {
            // Without a cursor position, the keys start from the centre of the client area.
            if (FeedbackCoordinate == null)
            {
                Rectangle rect = this.Map.ClientRectangle;
                return new Point(rect.Width >> 1, this.Map.ClientRectangle.Height >> 1);
            }
            else
                return this.Map.ToClient(FeedbackCoordinate);
        }

        private void SetCurrentLocation(Point location)
        {
            FeedbackCoordinate = this.Map.ToMap(location);
        }

        private Envelope GetInvalidExtent()
        {
            // Get the extent in which the feedback will be drawn.
            Envelope extent = GetFeedbackInvalidExtent();
            // These calls also refresh _segmentLength and _snappingTip, which the draw methods use
            // later.
            extent.Union(GetSegmentLengthInvalidExtent());
            extent.Union(GetSnappingTipInvalidExtent());
            return extent;
        }

        private Envelope GetSnappingTipInvalidExtent()
        {
            _snappingTip = String.Empty;
            if (_snappingResult == null)
                return null;

            // Falls back to the agent's layer name when the agent has no name.
            _snappingTip = String.IsNullOrEmpty(_snappingResult.SnappingAgent.Name) ? _snappingResult.SnappingAgent.MapLayer.Name : _snappingResult.SnappingAgent.Name;

            double tol = Map.SnappingEnvironment.ToleranceInMapUnits;
            // Text is anchored one snapping tolerance, in map units, to the right of the cursor.
            var c = new Coordinate(FeedbackCoordinate.X + tol, FeedbackCoordinate.Y);
            Point topLeft = Map.ToClient(c);

            Size size;
            using (var g = Graphics.FromImage(_dummyImage))
            {
                size = g.MeasureString(_snappingTip, _feedbackFont).ToSize();
            }
            // The measured pixel rectangle is converted to map units. The tip sits below the
            // anchor and the segment length above it.
            return Map.ToMap(new Rectangle(topLeft.X, topLeft.Y + size.Height, size.Width, size.Height));
        }

        private Envelope GetSegmentLengthInvalidExtent()
        {
            // Cleared first so that an early return leaves no stale length to draw.
            _segmentLength = String.Empty;
            if (!Map.SnappingEnvironment.ShowSegmentLength)
                return null;

            Coordinate c1 = GetLastCoordinate();
            if (c1 == null)
                return null;

            double len = c1.Distance(FeedbackCoordinate);
            // A zero length, with the cursor on the last vertex, shows nothing.
            if (len <= 0d)
                return null;

            double tol = Map.SnappingEnvironment.ToleranceInMapUnits;
            var c = new Coordinate(FeedbackCoordinate.X + tol, FeedbackCoordinate.Y);
            Point topLeft = Map.ToClient(c);

            _segmentLength = len.ToString(Map.SnappingEnvironment.SegmentLengthFormat);
            Size size;
            using (var g = Graphics.FromImage(_dummyImage))
            {
                size = g.MeasureString(_segmentLength, _feedbackFont).ToSize();
            }
            return Map.ToMap(new Rectangle(topLeft.X, topLeft.Y - size.Height, size.Width, size.Height));
        }
        private Envelope GetFeedbackInvalidExtent()
        {
            var extent = new Envelope(FeedbackCoordinate);

            // At least 2 pixels around the cursor, growing to the tolerance radius when that
            // circle is shown.
            int sizeToConsider = 2;

            if (Map.SnappingEnvironment.Active && Map.SnappingEnvironment.ShowToleranceRadius)
            {
                sizeToConsider = Map.SnappingEnvironment.ToleranceInClientUnits;
            }

            int fringe;
            foreach (PaintOperation op in FeedbackPointSymbol)
            {
                // Uses each paint operation's FringeSize minus its PointSize, and the largest
                // value wins. For example, fringe 12 with point size 4 gives 8, and a tolerance of
                // 15 would win over it.
                fringe = op.FringeSize;
                PointPaintOperation p = op as PointPaintOperation;
                if (p != null)
                {
                    fringe -= p.PointSize;
                }
                sizeToConsider = Math.Max(sizeToConsider, fringe);
            }

            double tolInMapUnits = Map.ToMap(sizeToConsider);
            return extent.Resize(tolInMapUnits, tolInMapUnits);
        }

        private void DrawPositionFeedback(Display display, bool useToleranceFeedback)
        {
            if ((Map.SnappingEnvironment.Active && Map.SnappingEnvironment.ShowToleranceRadius) || useToleranceFeedback)
            {
                FeedbackPointSymbol.DrawPoint(display,
                                              FeedbackCoordinate,
                                              Map.SnappingEnvironment.ToleranceInClientUnits);
            }
            else
            {
                DrawCrosshairFeedback(display);
            }
        }

        private void DrawCrosshairFeedback(Display display)
        {
            Graphics g = display.Graphics;
            Point p = Map.ToClient(FeedbackCoordinate);
            // White 3-pixel lines are drawn first, with 1-pixel black lines on top, to keep the
            // crosshair visible on any background. Each arm runs from 2 to DefaultTolerance pixels
            // from the centre, leaving a gap; at (100, 100) the left arm spans x 90 to 98.
            using (var whitePen = new System.Drawing.Pen(Color.White, 3.0f))
            {
                using (var blackPen = new System.Drawing.Pen(Color.Black, 1.0f))
                {
                    //Horiz
                    g.DrawLine(whitePen, p.X - DefaultTolerance, p.Y, p.X - 2, p.Y);
                    g.DrawLine(whitePen, p.X + DefaultTolerance, p.Y, p.X + 2, p.Y);
                    //Vertical
                    g.DrawLine(whitePen, p.X, p.Y - DefaultTolerance, p.X, p.Y - 2);
                    g.DrawLine(whitePen, p.X, p.Y + DefaultTolerance, p.X, p.Y + 2);
                    //Horiz
                    g.DrawLine(blackPen, p.X - DefaultTolerance, p.Y, p.X - 2, p.Y);
                    g.DrawLine(blackPen, p.X + DefaultTolerance, p.Y, p.X + 2, p.Y);
                    //Vertical
                    g.DrawLine(blackPen, p.X, p.Y - DefaultTolerance, p.X, p.Y - 2);
                    g.DrawLine(blackPen, p.X, p.Y + DefaultTolerance, p.X, p.Y + 2);
                }
            }
        }

        /// <summary>
        /// Subclasses should return the first anchor coordinate.
        /// If null is returned no feedback is drawn.
        /// </summary>
        /// <returns></returns>
        protected abstract Coordinate GetFirstAnchorCoordinate();

        /// <summary>
        /// Subclasses should return the second anchor coordinate.
        /// If null is returned no feedback is drawn.
        /// </summary>
        /// <returns></returns>
        protected abstract Coordinate GetSecondAnchorCoordinate();

        private Coordinate GetLastCoordinate()
        {
            // Returns the last coordinate of the current part, or null when there is no current
            // part or it is empty.
            if (Geometry == null || Geometry.CurrentPart == null)
                return null;

            int pointCount = Geometry.CurrentPart.Count;
            if (pointCount == 0)
                return null;

            return Geometry.CurrentPart[pointCount - 1];

        }

        private void DrawSegmentLength(Display display)
        {
            if (display == null)
                throw new ArgumentNullException("display");

            Coordinate c1 = GetLastCoordinate();
            if (c1 == null)
                return;

            // Recomputed here only to skip drawing a zero length. The text itself comes from
            // GetSegmentLengthInvalidExtent.
            double len = c1.Distance(FeedbackCoordinate);
            if (len <= 0d)
                return;

            double tol = Map.SnappingEnvironment.ToleranceInMapUnits;
            var c = new Coordinate(FeedbackCoordinate.X + tol, FeedbackCoordinate.Y);

            display.DrawText(_segmentLength, _feedbackFont, FeedbackTextColor, FeedbackHaloColor
                , c, TextAlignment.BottomLeft);
        }

        private void DrawSnappingTips(Display display)
        {
            if (display == null)
                throw new ArgumentNullException("display");

            if (_snappingResult == null)
                return;

            // Empty when the last invalidation found no snapping result.
            if (String.IsNullOrEmpty(_snappingTip))
                return;

            double tol = Map.SnappingEnvironment.ToleranceInMapUnits;
            var c = new Coordinate(FeedbackCoordinate.X + tol, FeedbackCoordinate.Y);

            display.DrawText(_snappingTip, _feedbackFont, FeedbackTextColor, FeedbackHaloColor, c,
                             TextAlignment.TopLeft);
        }
        #endregion
    }
}
