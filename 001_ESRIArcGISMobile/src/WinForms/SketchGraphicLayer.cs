using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
    /// <summary>
    /// Represents a <see cref="MapGraphicLayer"/> for storing sketch graphics that are used for editing.
    /// </summary>
    public class SketchGraphicLayer : MapGraphicLayer
    {
        private const int DefaultLineWidth = 2;
        private const int SemiTransparent = 50;
        private const int DefaultTransparency = 75;
        private const int Transparent = 100;
        private const int Opaque = 0;
        private const int VertexSymbolSize = 9;
        private Geometry _geometry = null;
        private Envelope _currentEnvelope = null;

        /// <summary>
        /// Occurs when the sketch geometry has been created or changed.
        /// </summary>
        public event EventHandler GeometrySet;

        /// <summary>
        /// Initializes a new instance of the <see cref="SketchGraphicLayer"/> class.
        /// </summary>
        public SketchGraphicLayer()
            : base(Properties.Resources.SketchMapGraphicLayer)
        {
            // The white line is 4 pixels (DefaultLineWidth * 2) against 2 for the green line, so a
            // white edge shows on each side of the green outline.
            PartSymbol = new CompositeSymbol(
                new FillSymbol(Symbol.CreateColorWithTransparency(Color.LightGreen, SemiTransparent)),
                new LineSymbol(Color.White, DefaultLineWidth * 2),
                new LineSymbol(Color.DarkGreen, DefaultLineWidth));

            VertexSymbol = new CompositeSymbol(
                new SimpleMarkerSymbol(Color.White, 4, Color.Empty, VertexSymbolSize, SimpleMarkerStyle.Square),
                new SimpleMarkerSymbol(Color.DarkGreen, 2, Color.Empty, VertexSymbolSize, SimpleMarkerStyle.Square));

            // This matches VertexSymbol except that it is red, so a selected vertex covers its
            // normal vertex marker at the same 9-pixel size.
            SelectedVertexSymbol = new CompositeSymbol(
                new SimpleMarkerSymbol(Color.White, 4, Color.Empty, VertexSymbolSize, SimpleMarkerStyle.Square),
                new SimpleMarkerSymbol(Color.Red, 2, Color.Empty, VertexSymbolSize, SimpleMarkerStyle.Square));
        }

        /// <summary>
        /// Gets the geometry being sketched.
        /// </summary>
        public Geometry Geometry
        {
            get { return _geometry; }
            set
            {
                // Assigning the same instance again does nothing: handlers stay as they are and no
                // events fire.
                if (ReferenceEquals(_geometry, value))
                    return;

                if (value != null)
                {
                    GeometryType gtype = value.GeometryType;
                    // Bad types are rejected before any state changes, so a failed assignment
                    // leaves the current sketch in place.
                    if (gtype == GeometryType.Null || gtype == GeometryType.Envelope)
                        throw new ArgumentException(Properties.Resources.InvalidOperationException_InvalidGeometryType);
                }

                _currentEnvelope = null;
                // Unhooking the old geometry stops its later edits from repainting this layer. Its
                // old extent is invalidated so the previous sketch is erased.
                if (_geometry != null)
                {
                    _geometry.GeometryChanged -= OnGeometryChanged;
                    _geometry.CurrentCoordinateIndexChanged -= OnGeometryCurrentVertexChanged;
                    OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(_geometry.Extent)));
                }

                _geometry = value;

                if (_geometry != null)
                {
                    _geometry.GeometryChanged += OnGeometryChanged;
                    _geometry.CurrentCoordinateIndexChanged += OnGeometryCurrentVertexChanged;
                    // The extent is cached so that later changes can invalidate the union of the
                    // old and new extents.
                    _currentEnvelope = _geometry.Extent;
                    OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(_currentEnvelope)));
                }

                // This fires on every real change, including a change to null.
                OnGeometrySet(EventArgs.Empty);
            }
        }

        private Envelope GetEnvelopeWithFringe(Envelope envelope)
        {
            Envelope result = new Envelope(envelope);
            // Without a map there is no pixel scale, so no fringe is added.
            if (Map == null)
                return result;

            // FringeSize pixels are converted to map units and halved. For example, a 9-pixel
            // fringe gives the map distance of 4.5 pixels on each Resize argument.
            double fringeSize = Map.ToMap(FringeSize) * 0.5;
            return result.Resize(fringeSize, fringeSize);
        }

        /// <summary>
        /// Gets the symbol used to draw the polyline, polygon and curve parts.
        /// </summary>
        public CompositeSymbol PartSymbol { get; private set; }

        /// <summary>
        /// Gets the symbol used to draw the multipoint, polyline, polygon and curve vertices.
        /// </summary>
        public CompositeSymbol VertexSymbol { get; private set; }

        /// <summary>
        /// Gets the symbol used to draw the selected multipoint, polyline, polygon or curve vertices.
        /// </summary>
        public CompositeSymbol SelectedVertexSymbol { get; private set; }

        private void OnGeometrySet(EventArgs e)
        {
            if (GeometrySet != null)
                GeometrySet(this, e);
        }

        /// <summary>
        /// Both the area the sketch left and the area it now covers are redrawn. For example, an
        /// old extent (0,0)-(10,10) and a new extent (5,5)-(20,12) invalidate (0,0)-(20,12).
        /// </summary>
        private void OnGeometryChanged(object sender, GeometryChangedEventArgs e)
        {
            Envelope ext = new Envelope(_currentEnvelope);
            _currentEnvelope = _geometry.Extent;
            ext.Union(_currentEnvelope);

            OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(ext)));
        }

        /// <summary>
        /// The selected vertex marker moves even when the extent stays the same, so the union is
        /// invalidated here as well.
        /// </summary>
        private void OnGeometryCurrentVertexChanged(object sender, EventArgs e)
        {
            Envelope ext = new Envelope(_currentEnvelope);
            _currentEnvelope = _geometry.Extent;
            ext.Union(_currentEnvelope);

            OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(ext)));
        }

        private void DrawSketch(MapSurface mapSurface)
        {
            if (mapSurface == null)
                throw new ArgumentNullException("mapSurface");

            if (Geometry == null)
                return;

            int partCount = Geometry.Parts.Count;
            if (partCount == 0)
                return;

            switch (Geometry.GeometryType)
            {
                case GeometryType.Polyline:
                case GeometryType.Polygon:
                    PartSymbol.Draw(mapSurface, Geometry);

                    CoordinateCollection currentPart = Geometry.CurrentPart;
                    if (currentPart != null)
                    {
                        // Rings under 4 coordinates and other parts under 3 are also drawn as a
                        // plain line, so the part in progress stays visible.
                        if ((currentPart.IsARing && currentPart.Count < 4) ||
                            (!currentPart.IsARing && currentPart.Count < 3))
                        {
                            PartSymbol.DrawLine(mapSurface, Geometry.CurrentPart);
                        }
                    }

                    break;

            }

            // Vertices are drawn after the parts, and the selected vertex is drawn last, so each
            // sits on top of what came before.
            foreach (CoordinateCollection coordinates in Geometry.Parts)
                DrawVertices(mapSurface, coordinates);

            // A negative index means no vertex is selected.
            if (Geometry.CurrentCoordinateIndex >= 0)
                SelectedVertexSymbol.DrawPoint(mapSurface, Geometry.CurrentPart[Geometry.CurrentCoordinateIndex]);
        }

        internal void DrawVertices(MapSurface mapSurface, CoordinateCollection coordinates)
        {
            if (coordinates == null || coordinates.Count == 0)
                return;

            VertexSymbol.DrawMultipoint(mapSurface, coordinates);
        }

        /// <summary>
        /// Gets the index of the geometry part closest to the specified coordinate.
        /// </summary>
        /// <param name="coordinate">The coordinate whose closest part should be found.</param>
        /// <returns>The index of the closest geometry part. The value will be less than zero if not found.</returns>
        public int GetClosestPart(Coordinate coordinate)
        {
            // A null or empty geometry returns -1 without a search.
            if (_geometry == null || _geometry.IsEmpty)
                return -1;

            Coordinate nearestCoordinate = new Coordinate();
            double distance = 0d;

            int nearestPartIndex = -1;
            int nearestCoordinateIndex = -1;
            _geometry.GetNearestCoordinate(coordinate, nearestCoordinate,
                ref nearestPartIndex, ref nearestCoordinateIndex, ref distance);

            return nearestPartIndex;
        }

        /// <summary>
        /// Gets the maximum amount of mapping surface pixels defined by the sketch symbols that should be
        /// added around feature to ensure that the graphics are in the visible area.
        /// </summary>
        public int FringeSize
        {
            get
            {
                // Only the vertex symbols count toward the fringe, and PartSymbol is not included.
                // With no symbols the result is 0.
                int fringeSize = 0;

                foreach (Symbol symbol in VertexSymbol)
                {
                    if (symbol.FringeSize > fringeSize)
                        fringeSize = symbol.FringeSize;
                }

                foreach (Symbol symbol in SelectedVertexSymbol)
                {
                    if (symbol.FringeSize > fringeSize)
                        fringeSize = symbol.FringeSize;
                }

                return fringeSize;
            }
        }

        /// <summary>
        /// Releases all resources used by this layer.
        /// </summary>
        /// <param name="disposing"><c>true</c> if releasing unmanaged and managed resources, <c>false</c> if only releasing unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Symbols are released only on explicit disposal. The finally block still runs
                // base.Dispose if a symbol's Dispose throws.
                if (!disposing)
                    return;

                if (PartSymbol != null)
                    PartSymbol.Dispose();

                PartSymbol = null;

                if (VertexSymbol != null)
                    VertexSymbol.Dispose();

                VertexSymbol = null;

                if (SelectedVertexSymbol != null)
                    SelectedVertexSymbol.Dispose();

                SelectedVertexSymbol = null;

                if (_geometry != null)
                {
                    _geometry.GeometryChanged -= OnGeometryChanged;
                    _geometry.CurrentCoordinateIndexChanged -= OnGeometryCurrentVertexChanged;
                }

                _geometry = null;
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Draws the edited geometry to the mapping surface.
        /// </summary>
        /// <param name="mapSurface">The mapping surface on which to draw the geometry.</param>
        protected internal override void Draw(MapSurface mapSurface)
        {
            // The base graphics are drawn first so the sketch appears above them.
            base.Draw(mapSurface);
            DrawSketch(mapSurface);
        }
    }
}
