#region

using System;
using System.Drawing;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Sketch;
using SnappingResult = ESRI.ArcGIS.Mobile.Sketch.SnappingResult;
using Coordinate = ESRI.ArcGIS.Mobile.Geometries.Coordinate;
using Envelope = ESRI.ArcGIS.Mobile.Geometries.Envelope;
using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;
using Math = System.Math;

#endregion

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
    /// <summary>
    /// Provides abstract implementation of base sketching tool. 
    /// </summary>
    public abstract class SketchTool : MapAction
    {
        #region Constructors
        /// <summary>
        /// Scratch surface used only to create a Graphics for MeasureString when sizing the segment
        /// length and snapping tip text; it is never drawn.
        /// </summary>
        private Image _dummyImage = new Bitmap(10, 10);
        /// <summary>
        /// Creates new instance of the sketch tool with specified name.
        /// </summary>
        /// <param name="name"></param>
        protected SketchTool(string name)
            : base(true)
        {
            SketchToolName = name;

            // Goes through the Font setter, which disposes any previous font before storing this
            // one.
            Font = new Font("Tahoma", 12, FontStyle.Regular);
            // Each feedback symbol stacks a wide white stroke under a narrower black one, so
            // feedback stays visible on both light and dark map backgrounds.
            FeedbackLineSymbol = new CompositeSymbol(
                // default line
                new LineSymbol(Color.White, 4),
                new LineSymbol(Color.Black, 2));
            FeedbackVertexSymbol = new CompositeSymbol(
                // default marker
                new SimpleMarkerSymbol(Color.White, 4, Color.Empty, DefaultTolerance, SimpleMarkerStyle.Square),
                new SimpleMarkerSymbol(Color.Black, 2, Color.Empty, DefaultTolerance, SimpleMarkerStyle.Square));
            FeedbackToleranceSymbol = new CompositeSymbol(
                // default tolerance
                new SimpleMarkerSymbol(Color.White, 4, Color.Empty, DefaultTolerance, SimpleMarkerStyle.Circle),
                new SimpleMarkerSymbol(Color.Black, 2, Color.Empty, DefaultTolerance, SimpleMarkerStyle.Circle));
            FeedbackTextColor = Color.Black;
            FeedbackHaloColor = Color.Transparent;
        }

        /// <summary>
        /// Symbols and the font are owned by this tool and released here; the base class still runs
        /// if one of these Dispose calls throws.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing)
                {
                    if (FeedbackLineSymbol != null)
                    {
                        FeedbackLineSymbol.Dispose();
                    }
                    FeedbackLineSymbol = null;

                    if (FeedbackVertexSymbol != null)
                    {
                        FeedbackVertexSymbol.Dispose();
                    }
                    FeedbackVertexSymbol = null;

                    if (FeedbackToleranceSymbol != null)
                    {
                        FeedbackToleranceSymbol.Dispose();
                    }
                    FeedbackToleranceSymbol = null;

                    if (_feedbackFont != null)
                    {
                        _feedbackFont.Dispose();
                    }
                    _feedbackFont = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets the name of this sketch tool.
        /// </summary>
        /// <value>The name of the sketch tool.</value>
        public string SketchToolName { get; private set; }

        /// <summary>
        /// Gets or sets a <see cref="CompositeSymbol"/> used to display feedback line.
        /// </summary>
        /// <value>A <see cref="CompositeSymbol"/> used to display feedback line.</value>
        public CompositeSymbol FeedbackLineSymbol { get; private set; }

        /// <summary>
        /// Gets or sets a <see cref="CompositeSymbol"/> used to display vertices of the feedback.
        /// </summary>
        /// <value>A <see cref="CompositeSymbol"/> used to display feedback vertices.</value>
        public CompositeSymbol FeedbackVertexSymbol { get; private set; }

        /// <summary>
        /// Gets or sets a <see cref="CompositeSymbol"/> used to display the tolerance.
        /// </summary>
        /// <value>The <see cref="CompositeSymbol"/> used to display the tolerance.</value>
        public CompositeSymbol FeedbackToleranceSymbol { get; private set; }

        /// <summary>
        /// Gets or sets the font used for sketch feedback.
        /// </summary>
        public Font Font
        {
            get { return _feedbackFont; }
            // Assigning a different font disposes the old one, so a font handed in here must not
            // be shared with or used by other owners afterwards.
            set
            {
                if (_feedbackFont != value)
                {
                    if (_feedbackFont != null)
                    {
                        _feedbackFont.Dispose();
                    }
                    _feedbackFont = value;
                }
            }
        }

        /// <summary>
        /// Reset and ShouldSerialize pairs follow the Windows Forms designer convention, and their
        /// defaults must stay in step with the constructor.
        /// </summary>
        private void ResetFont()
        {
            if (_feedbackFont != null)
            {
                _feedbackFont.Dispose();
            }
            _feedbackFont = new Font("Tahoma", 12, FontStyle.Regular);
        }

        private bool ShouldSerializeFont()
        {
            using (Font defaultFont = new Font("Tahoma", 12, FontStyle.Regular))
            {
                // Compares against a freshly built default font because the stored font may be a
                // different instance with the same settings.
                return !defaultFont.Equals(_feedbackFont);
            }
        }

        /// <summary>
        /// Gets or sets the text color.
        /// </summary>
        public Color FeedbackTextColor { get; set; }

        private void ResetFeedbackTextColor()
        {
            FeedbackTextColor = Color.Black;
        }

        private bool ShouldSerializeFeedbackTextColor()
        {
            return FeedbackTextColor != Color.Black;
        }

        /// <summary>
        /// Gets the edge color for text.
        /// </summary>
        public Color FeedbackHaloColor { get; set; }

        private void ResetFeedbackHaloColor()
        {
            FeedbackHaloColor = Color.Transparent;
        }

        private bool ShouldSerializeFeedbackHaloColor()
        {
            return FeedbackHaloColor != Color.Transparent;
        }

        private const int DefaultLineWidth = 2;
        private const int SemiTransparent = 50;
        private const int Transparent = 100;
        private const int Opaque = 0;
        private const short DefaultTolerance = 9;

        /// <summary>
        /// Gets or sets a value indicating whether the Sketch Tool should take the snapping enviroment into account when drawing.
        /// </summary>
        /// <value>
        /// <c>true</c> if the sketch tool should consider the snapping environment.
        /// </value>
        protected bool UseSnappingEnvironment { get; set; }

        /// <summary>
        /// Gets a value indicating whether this sketching tool is valid, i.e. ready to sketch.
        /// </summary>
        /// <value><c>true</c> means the tool is valid <c>false</c> otherwise.</value>
        protected bool IsValid
        {
            // Sketching needs a map, a sketch layer and a geometry on that layer; every input
            // handler checks this before touching Geometry.
            get { return Map != null && Map.IsValid && SketchGraphicLayer != null && SketchGraphicLayer.Geometry != null; }
        }

        /// <summary>
        /// Gets the <see cref="Map"/>'s sketch graphic layer.
        /// </summary>
        /// <value>A <see cref="SketchGraphicLayer"/> instance.</value>
        /// <remarks>
        /// The value is <c>null</c> when <see cref="Map"/> is <c>null</c> or the Map
        /// does not contain a <see cref="SketchGraphicLayer"/>.
        /// </remarks>
        public SketchGraphicLayer SketchGraphicLayer { get; private set; }

        /// <summary>
        /// Gets the geometry used for sketching.
        /// </summary>
        /// <value>A <see cref="Geometry"/> instance.</value>
        /// <remarks>This is equivalent to <see cref="SketchGraphicLayer"/>.Geometry.</remarks>
        protected Geometry Geometry { get; private set; }


        /// <summary>
        /// Feedback is only drawn while active and attached to both a map and a sketch layer; the
        /// cursor is re-centred whenever this changes.
        /// </summary>
        private void UpdateFeedbackStatus()
        {
            CanDrawFeedback = Active && SketchGraphicLayer != null && Map != null;
            ResetFeedbackCoordinate();
        }

        /// <summary>
        /// Resets the feedback <see cref="Coordinate"/> 
        /// If sketching, the location is set to the client center; otherwise, the location is set to <c>null</c>.
        /// </summary>
        protected void ResetFeedbackCoordinate()
        {
            if (!IsValid) return;
            if (Active)
            {
                // Halving the client width and height with a shift places the cursor at the centre
                // of the visible map.
                Point p = new Point(Map.ClientRectangle.Width >> 1, Map.ClientRectangle.Height >> 1);
                FeedbackCoordinate = Map.ToMap(p);
            }
            else
            {
                FeedbackCoordinate = null;
            }

            InvalidateMap();
        }

        /// <summary>
        /// When the layer receives a new geometry, the handler moves off the old one so the
        /// previous geometry does not keep calling back into this tool.
        /// </summary>
        private void OnSketchGeometrySet(object sender, EventArgs e)
        {
            if (Geometry != SketchGraphicLayer.Geometry && Geometry != null)
            {
                Geometry.CurrentCoordinateIndexChanged -= OnSketchGeometryCurrentCoordinateChanged;
                Geometry = null;
            }

            if (Geometry == null)
            {
                Geometry = SketchGraphicLayer.Geometry;
                if (Geometry != null)
                {
                    Geometry.CurrentCoordinateIndexChanged += OnSketchGeometryCurrentCoordinateChanged;
                }
            }

            UpdateFeedbackStatus();
        }

        private void OnSketchGeometryCurrentCoordinateChanged(object sender, EventArgs e)
        {
            InvalidateMap();
        }

        #endregion

        /// <summary>
        /// Handles the <see cref="OnActiveChanged"/> method and turns on or off this sketch tool.
        /// </summary>
        /// <param name="active">A boolean indicating whether or not to activate this <see cref="MapAction"/>.</param>
        protected override void OnActiveChanged(bool active)
        {
            InvalidateMap();
            UpdateFeedbackStatus();

            base.OnActiveChanged(active);
        }

        /// <summary>
        /// The old map's event and layer hooks are removed before attaching to the new map, so
        /// events never fire from two maps at once.
        /// </summary>
        protected override void OnSetMap(Map map)
        {
            if (Map != null)
            {
                Map.MapGraphicLayerCollectionChanged -= MapGraphicLayersListChanged;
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
            if (map == null) return;
            // Only the first SketchGraphicLayer on the map is used.
            SketchGraphicLayer = (SketchGraphicLayer)map.MapGraphicLayers.GetFirstLayerOfType(typeof(SketchGraphicLayer));
            if (SketchGraphicLayer == null) return;
            Geometry = SketchGraphicLayer.Geometry;
            if (Geometry != null) Geometry.CurrentCoordinateIndexChanged += OnSketchGeometryCurrentCoordinateChanged;
            SketchGraphicLayer.GeometrySet += OnSketchGeometrySet;
            InvalidateMap();
        }

        private void DetachFromSketchGraphicLayer()
        {
            if (SketchGraphicLayer == null) return;
            SketchGraphicLayer.GeometrySet -= OnSketchGeometrySet;
            if (Geometry != null) Geometry.CurrentCoordinateIndexChanged -= OnSketchGeometryCurrentCoordinateChanged;
            Geometry = null;
            SketchGraphicLayer = null;
        }

        /// <summary>
        /// If the sketch layer is still on the map nothing changes; otherwise the tool detaches and
        /// looks for a replacement layer.
        /// </summary>
        private void MapGraphicLayersListChanged(object sender, EventArgs e)
        {
            if (SketchGraphicLayer != null)
            {
                // Map cannot be null here, because this handler is only subscribed while a map is
                // set.
                if (Map.MapGraphicLayers.Contains(SketchGraphicLayer)) return;
                DetachFromSketchGraphicLayer();
            }
            AttachToSketchGraphicLayer(Map);
        }

        #region Helper methods

        /// <summary>
        /// Snaps the specified coordinate to the nearest coordinate in the current sketch; only, if the coordinate is within snapping tolerance.
        /// </summary>
        /// <param name="coordinate">A <see cref="Coordinate"/> instance.</param>
        /// <param name="partIndex">Index of the part containing the the nearest <paramref name="coordinate"/>; <c>-1</c> otherwise.</param>
        /// <param name="segmentIndex">The segment index which contains this <paramref name="coordinate"/>; <c>-1</c> otherwise.</param>
        internal void SnapToNearestCoordinate(Coordinate coordinate, ref int partIndex, ref int segmentIndex)
        {
            if (Geometry == null) return;
            if (Geometry.IsEmpty) return;
            double tolerance = 0;
            // Uses the snapping environment's tolerance only while it is active with a positive
            // tolerance; otherwise it falls back to DefaultTolerance pixels converted to map
            // units.
            if (SnappingEnvironment == null)
            {
                tolerance = Map.ToMap(DefaultTolerance);
            }
            else
            {
                tolerance = SnappingEnvironmentActive ? SnappingEnvironment.ToleranceInMapUnits : Map.ToMap(DefaultTolerance);
            }
            // The tolerance is squared because the geometry reports squared distances, which saves
            // a square root per comparison.
            double tolerance2 = Math.Pow(tolerance, 2);

            Coordinate c = new Coordinate();
            partIndex = -1;
            segmentIndex = -1;
            double distanceSquared = 0;
            Geometry.GetNearestCoordinate(coordinate, c, ref partIndex, ref segmentIndex, ref distanceSquared);
            // Out of tolerance, the coordinate is left as it was and both indexes are reset to -1,
            // so callers can test for a negative value to mean no snap.
            if (distanceSquared <= tolerance2)
            {
                // Assign changes the caller's coordinate in place, which can be FeedbackCoordinate
                // itself.
                coordinate.Assign(c);
            }
            else
            {
                partIndex = segmentIndex = -1;
                return;
            }
        }

        /// <summary>
        /// Snaps the specified coordinate to the nearest vertex in the current sketch; only, if the vertex is within snapping tolerance.
        /// </summary>
        /// <param name="coordinate">A <see cref="Coordinate"/> instance.</param>
        /// <param name="partIndex">Index of the part containing the nearest <paramref name="coordinate"/>; <c>-1</c> otherwise.</param>
        /// <param name="vertexIndex">The index of the nearest vertex; <c>-1</c> otherwise.</param>
        protected void SnapToNearestVertex(Coordinate coordinate, ref int partIndex, ref int vertexIndex)
        {
            if (coordinate == null) return;
            if (Geometry == null) return;
            if (Geometry.IsEmpty) return;
            double tolerance = 0;
            if (SnappingEnvironment == null)
            {
                tolerance = Map.ToMap(DefaultTolerance);
            }
            else
            {
                tolerance = SnappingEnvironmentActive ? SnappingEnvironment.ToleranceInMapUnits : Map.ToMap(DefaultTolerance);
            }
            double tolerance2 = Math.Pow(tolerance, 2);

            Coordinate c = new Coordinate();
            partIndex = -1;
            vertexIndex = -1;
            // Starts at the maximum value so that, if the call leaves the distance unchanged, the
            // tolerance test fails rather than snapping.
            double distanceSquared = Double.MaxValue;
            if (!Geometry.GetNearestVertex(coordinate, c, ref partIndex, ref vertexIndex, ref distanceSquared)) return;
            if (distanceSquared <= tolerance2)
            {
                coordinate.Assign(c);
            }
            else
            {
                partIndex = vertexIndex = -1;
                return;
            }
        }
        #endregion

        #region Drawing

        ///<summary>
        /// Gets or sets the feedback coordinate for this sketch tool. 
        ///</summary>
        public Coordinate FeedbackCoordinate
        {
            get { return _feedbackCoordinate; }
            // Setting a new value snaps it straight away when UseSnappingEnvironment is on, so
            // readers always see the snapped position.
            protected set
            {
                _feedbackCoordinate = value;
                if (value == null) return;
                if (UseSnappingEnvironment)
                {
                    SnapFeedbackCoordinate();
                }
            }
        }

        ///<summary>
        /// Gets a value indicating whether the <see cref="SketchGraphicLayer"/> 
        /// has a <see cref="SnappingEnvironment"/> and whether it is active. 
        ///</summary>
        protected bool SnappingEnvironmentActive
        {
            get
            {
                // A zero tolerance counts as inactive even if the environment itself is switched
                // on.
                return
                    SnappingEnvironment != null
                    && SnappingEnvironment.Active
                    && SnappingEnvironment.Tolerance > 0;
            }
        }

        ///<summary>
        /// Gets a <see cref="SnappingEnvironment"/> for this tool.
        ///</summary>
        protected SnappingEnvironment SnappingEnvironment
        {
            get
            {
                if (Map == null)
                {
                    return null;
                }
                return Map.SnappingEnvironment;
            }
        }

        ///<summary>
        /// Provides the callback method that can be implemented by subclasses to initialize 
        /// the sketch tool from the initial sketch.
        ///</summary>
        ///<param name="sketch">The current sketch.</param>
        protected virtual void OnSketchSet(SketchGraphicLayer sketch)
        {
        }

        /// <summary>
        /// Draws feedback based on <see cref="Geometry"/>, <see cref="SketchTool.FeedbackCoordinate"/> and
        /// <see cref="SnappingAgent"/> settings.
        /// </summary>
        /// <param name="e">A valid <see cref="MapPaintEventArgs"/> to draw feedback onto <see cref="MapSurface"/>.</param>
        /// <param name="lineFeedback">Inidicates whether to include line feedback during drawing.</param>
        protected void DrawFeedback(MapPaintEventArgs e, bool lineFeedback)
        {
            if (!CanDrawFeedback) return;
            if (e == null) throw new ArgumentNullException("e");

            if (FeedbackCoordinate == null || FeedbackCoordinate.IsEmpty) return;

            // Guide lines go from each anchor to the cursor; an anchor can be null at either end
            // of a part.
            if (lineFeedback && Geometry != null)
            {
                Coordinate coordinate1 = GetFirstAnchorCoordinate();
                Coordinate coordinate2 = GetSecondAnchorCoordinate();
                if (coordinate1 != null)
                {
                    FeedbackLineSymbol.DrawLine(e.MapSurface, coordinate1, FeedbackCoordinate);
                }
                if (coordinate2 != null)
                {
                    FeedbackLineSymbol.DrawLine(e.MapSurface, coordinate2, FeedbackCoordinate);
                }

                DrawSegmentLength(e.MapSurface);
            }

            DrawPositionFeedback(e.MapSurface);
            DrawSnappingTips(e.MapSurface);
        }

        /// <summary>
        /// Invalidates the current location coordinate plus anchor coordinates.
        /// </summary>
        protected void InvalidateMap()
        {
            // Repaints the union of the old and new feedback extents, so the previous cursor,
            // guide lines and labels get erased.
            if (!CanDrawFeedback) return;
            Envelope rectangle = null;
            try
            {
                if (FeedbackCoordinate == null || FeedbackCoordinate.IsEmpty) return;

                // first, get the extent of the feedback
                rectangle = GetInvalidExtent();

                if (Geometry == null) return;
                if (Geometry.CurrentPart == null) return;

                Coordinate coord1 = GetFirstAnchorCoordinate();
                Coordinate coord2 = GetSecondAnchorCoordinate();

                if (coord1 != null) rectangle.Union(coord1);
                if (coord2 != null) rectangle.Union(coord2);

            }
            finally
            {
                // Runs even on the early returns above; rectangle can then be null and the
                // previous extent is still invalidated, clearing stale feedback.
                Envelope env = _previousInvalidExtent != null ? _previousInvalidExtent : new Envelope();
                env.Union(rectangle);

                Map.Invalidate(env);
                if (_previousInvalidExtent != null)
                {
                    // The envelope is updated in place once it exists, rather than replaced on
                    // every call.
                    _previousInvalidExtent.Initialize(rectangle);
                }
                else
                {
                    _previousInvalidExtent = rectangle;
                }

            }
        }

        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            try
            {
                // Key presses less than 150 ms apart, such as auto-repeat, move the cursor 8
                // pixels instead of 1.
                int diff = Environment.TickCount - _lastTick;
                _lastTick = Environment.TickCount;
                int increment = 1;
                if (diff < 150)
                {
                    increment = 8;
                }

                Rectangle rect = Map.ClientRectangle;
                Envelope env = Map.Extent;

                Point p = GetCurrentLocation();

                switch (e.KeyCode)
                {
                    case Keys.Left:
                        p.X -= increment;
                        // Hitting the left edge re-centres the map on its left edge, then shifts
                        // the cursor half a screen back so it stays over the same map location.
                        if (p.X <= rect.Left)
                        {
                            env.CenterAt(env.XMin, env.YCenter);
                            Map.Extent = env;
                            p.X += rect.Width >> 1;
                        }
                        break;
                    case Keys.Right:
                        p.X += increment;
                        if (p.X >= rect.Right)
                        {
                            env.CenterAt(env.XMax, env.YCenter);
                            Map.Extent = env;
                            p.X -= rect.Width >> 1;
                        }
                        break;
                    case Keys.Up:
                        p.Y -= increment;
                        if (p.Y <= rect.Top)
                        {
                            env.CenterAt(env.XCenter, env.YMax);
                            Map.Extent = env;
                            p.Y += rect.Height >> 1;
                        }
                        break;
                    case Keys.Down:
                        p.Y += increment;
                        if (p.Y >= rect.Bottom)
                        {
                            env.CenterAt(env.XCenter, env.YMin);
                            Map.Extent = env;
                            p.Y -= rect.Height >> 1;
                        }
                        break;
                    default:
                        return;
                }
                // Invalidates before and after the move, so both the old and the new feedback
                // areas get repainted.
                InvalidateMap();
                SetCurrentLocation(p);
                InvalidateMap();
            }
            catch (Exception)
            {
            }
            finally
            {
                base.OnMapKeyDown(e);
            }
        }
        // used to calculate invalidate rectangle
        private Envelope _previousInvalidExtent;

        private void SnapFeedbackCoordinate()
        {
            if (!SnappingEnvironmentActive) return;
            // The result is kept so the snapping tip can name the layer or agent that was snapped
            // to.
            _snappingResult = SnappingEnvironment.Snap(FeedbackCoordinate, false);
        }

        private Coordinate _feedbackCoordinate;
        private SnappingResult _snappingResult;

        private Point GetCurrentLocation()
        {
            if (FeedbackCoordinate == null)
            {
                Rectangle rect = Map.ClientRectangle;
                return new Point(rect.Width >> 1, Map.ClientRectangle.Height >> 1);
            }
            return Map.ToClient(FeedbackCoordinate);
        }

        private void SetCurrentLocation(Point location)
        {
            FeedbackCoordinate = Map.ToMap(location);
        }

        private Envelope GetInvalidExtent()
        {
            Envelope feedbackExtent = GetFeedbackInvalidExtent();
            feedbackExtent.Union(GetSegmentLengthInvalidExtent());
            feedbackExtent.Union(GetSnappingTipInvalidExtent());
            return feedbackExtent;
        }

        /// <summary>
        /// Also sets _snappingTip as a side effect, and DrawSnappingTips depends on this having run
        /// through InvalidateMap first.
        /// </summary>
        private Envelope GetSnappingTipInvalidExtent()
        {
            _snappingTip = string.Empty;
            if (_snappingResult == null) return null;

            // Falls back to the map layer name when the agent has no name of its own.
            _snappingTip = string.IsNullOrEmpty(_snappingResult.SnappingAgent.Name)
                                     ? _snappingResult.SnappingAgent.MapLayer.Name
                                     : _snappingResult.SnappingAgent.Name;

            double tolerance = SnappingEnvironment.ToleranceInMapUnits;
            // The label is placed one tolerance to the right of the cursor, just outside the
            // tolerance circle.
            Coordinate stmp = new Coordinate(FeedbackCoordinate.X + tolerance, FeedbackCoordinate.Y);
            Point tmp1 = Map.ToClient(stmp);

            Size size;
            using (Graphics graphics = Graphics.FromImage(_dummyImage))
            {
                size = graphics.MeasureString(_snappingTip, _feedbackFont).ToSize();
            }
            // The tip box sits one text height below that anchor point, matching the TopLeft
            // alignment used when it is drawn.
            Rectangle rect = new Rectangle(tmp1.X, tmp1.Y + size.Height, size.Width, size.Height);
            return Map.ToMap(rect);
        }

        private Envelope GetSegmentLengthInvalidExtent()
        {
            // Also caches the formatted length text that DrawSegmentLength draws, so that text is
            // only current after an invalidate.
            _segmentLength = string.Empty;
            if (!SnappingEnvironment.ShowSegmentLength) return null;
            Coordinate last = GetLastCoordinate();
            if (last == null) return null;
            double distance = last.Distance(FeedbackCoordinate);
            // No label is shown when the cursor is on the last vertex.
            if (distance <= 0) return null;

            double tolerance = SnappingEnvironment.ToleranceInMapUnits;
            Coordinate stmp = new Coordinate(FeedbackCoordinate.X + tolerance, FeedbackCoordinate.Y);
            Point tmp1 = Map.ToClient(stmp);

            _segmentLength = distance.ToString(SnappingEnvironment.SegmentLengthFormat);

            Size size;
            using (Graphics graphics = Graphics.FromImage(_dummyImage))
            {
                size = graphics.MeasureString(_segmentLength, _feedbackFont).ToSize();
            }
            // Stroke a envelope of size of the segment length around the location 
            // coordinate point (the location is the offset for the feedback text). 
            Rectangle rect = new Rectangle(tmp1.X, tmp1.Y - size.Height, size.Width, size.Height);

            return Map.ToMap(rect);
        }

        private Envelope GetFeedbackInvalidExtent()
        {
            // Set up an envelope centered around the feedback coordinate
            Envelope env = new Envelope(FeedbackCoordinate);

            int size = 0;
            if (SnappingEnvironmentActive && SnappingEnvironment.ShowToleranceRadius)
            {
                foreach (Symbol symbol in FeedbackToleranceSymbol)
                {
                    SimpleMarkerSymbol markerSymbol = symbol as SimpleMarkerSymbol;
                    if (markerSymbol != null)
                    {
                        // Marker size is a diameter, so it is set to twice the tolerance radius in
                        // pixels.
                        markerSymbol.MarkerSize = SnappingEnvironment.ToleranceInClientUnits * 2;
                    }
                    size = Math.Max(size, symbol.FringeSize);
                }
            }
            foreach (Symbol symbol in FeedbackVertexSymbol)
            {
                size = Math.Max(size, symbol.FringeSize);
            }

            // The pixel size of the largest symbol fringe is converted to map units so the
            // envelope covers the whole drawn marker.
            double val = Map.ToMap(size);
            return env.Resize(val, val);
        }

        private void DrawPositionFeedback(MapSurface mapSurface)
        {
            // set tolerance symbol sizes
            foreach (Symbol symbol in FeedbackToleranceSymbol)
            {
                SimpleMarkerSymbol markerSymbol = symbol as SimpleMarkerSymbol;
                if (markerSymbol != null)
                {
                    // Without an active snapping radius, the circle falls back to DefaultTolerance
                    // pixels.
                    markerSymbol.MarkerSize =
                        SnappingEnvironmentActive
                        && SnappingEnvironment.ShowToleranceRadius
                            ? SnappingEnvironment.ToleranceInClientUnits * 2
                            : DefaultTolerance;
                }
            }
            FeedbackToleranceSymbol.DrawPoint(mapSurface, FeedbackCoordinate);
        }

        private Coordinate GetLastCoordinate()
        {
            if (Geometry == null || Geometry.CurrentPart == null) return null;
            int count = Geometry.CurrentPart.Count;
            if (count == 0) return null;

            return Geometry.CurrentPart[count - 1];
        }

        private void DrawSegmentLength(MapSurface mapSurface)
        {
            if (!SnappingEnvironment.ShowSegmentLength) return;
            Coordinate last = GetLastCoordinate();
            if (last == null) return;
            double distance = last.Distance(FeedbackCoordinate);
            if (distance <= 0) return;

            double tolerance = SnappingEnvironment.ToleranceInMapUnits;
            Coordinate stmp = new Coordinate(FeedbackCoordinate.X + tolerance, FeedbackCoordinate.Y);

            mapSurface.DrawText(_segmentLength, _feedbackFont, FeedbackTextColor, FeedbackHaloColor, stmp, TextAlignment.BottomLeft);
        }

        private string _segmentLength;

        private void DrawSnappingTips(MapSurface mapSurface)
        {
            if (!SnappingEnvironment.ShowTips) return;
            if (_snappingResult == null) return;
            if (string.IsNullOrEmpty(_snappingTip)) return;
            double tolerance = SnappingEnvironment.ToleranceInMapUnits;
            Coordinate stmp = new Coordinate(FeedbackCoordinate.X + tolerance, FeedbackCoordinate.Y);

            mapSurface.DrawText(_snappingTip, _feedbackFont, FeedbackTextColor, FeedbackHaloColor, stmp, TextAlignment.TopLeft);
        }

        private string _snappingTip;

        ///<summary>
        /// Gets the first anchor <see cref="Coordinate"/> for drawing this sketch tool.
        ///</summary>
        /// <returns></returns>
        protected abstract Coordinate GetFirstAnchorCoordinate();

        ///<summary>
        /// Gets the second anchor <see cref="Coordinate"/> for drawing this sketch tool.
        ///</summary>
        /// <returns></returns>
        protected abstract Coordinate GetSecondAnchorCoordinate();

        private Font _feedbackFont;
        private int _lastTick;
        protected virtual bool CanDrawFeedback { get; set; }

        #endregion
    }
}
