using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

using System.Drawing;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;

using Resources = ESRI.ArcGIS.Mobile.Properties.Resources;


namespace ESRI.ArcGIS.Mobile.Sketch
{
    /// <summary>
    ///  Class to represent Sketching Layer. 
    /// </summary>
    public class SketchGraphicLayer : MapGraphicLayer
	{
        #region Private Constants

        private const int DefaultLineWidth = 2;
        private const int SemiTransparency = 50;
        private const int DefaultTransparency = 75;
        private const int TotalTransparency = 100;
        private const int Opaque = 0;
        private const int DefaultTolerance = 10;

        #endregion

        #region Private Variables

        private Geometry m_geometry;
        private Envelope m_currentEnvelope;
        private List<Geometry> m_geometryBag;

        #endregion

        #region contructors

        /// <summary>
        /// Constructor used to initialize the new object instance of 
        /// SketchGraphicLayer
        /// </summary>
        public SketchGraphicLayer()
            : base(Resources.SketchMapGraphicLayer)
        {

            //default symbols;
            m_partSymbol = new Symbol(new PointPaintOperation(
                Color.LightGreen, 
                DefaultLineWidth, 
                Opaque, 
                Color.LightGreen, 
                DefaultTransparency,
                DefaultTolerance,
                PointPaintStyle.Square));
            m_vertexSymbol = new Symbol(new PointPaintOperation(
                Color.LightGreen, 
                DefaultLineWidth, 
                Opaque,
                Color.LightGreen, 
                SemiTransparency,
                DefaultTolerance,
                PointPaintStyle.Square));
            m_selectedVertexSymbol = new Symbol(new PointPaintOperation(
                Color.Red, 
                DefaultLineWidth, 
                Opaque, 
                Color.Red, 
                SemiTransparency,
                DefaultTolerance,
                PointPaintStyle.Square));
            //default
            m_geometryBag = new List<Geometry>();
        }

        #endregion

        #region overridden class methods

        /// <summary>
        /// Public Class Method to get the string representation of the object
        /// </summary>
        /// <returns>The string representation of the object</returns>
        public override string ToString()
        {
            return "SketchGraphicLayer";
        }

        #endregion

        #region Public Class 
        /// <summary>
        /// The class property used to get the current sketched geometry.
        /// </summary>
        /// <remarks>
        /// The property name Geometry was chosen for naming convention conformance.  It is in fact a geospatial geometry 
        /// but in the context of sketching, it is the active line or polygon that the user is working on positioning.
        /// </remarks>
        public Geometry Geometry
        {
            get { return m_geometry; }
            set
            {
                //Geomentries are exactly same. Return
                if (ReferenceEquals(m_geometry, value))
                {
                    return;
                }

                if (value != null)
                {
                    GeometryType type = value.GeometryType;

                    // Null and Envelope geometries are rejected before any state changes, so a
                    // rejected value leaves the current geometry and its handlers in place.
                    if (type == GeometryType.Null || type == GeometryType.Envelope)
                    {
                        throw new ArgumentException(Resources.InvalidOperationException_InvalidGeometryType);
                    }
                }

                // Stays null when the new geometry is null; otherwise it is refilled from the new
                // extent below.
                m_currentEnvelope = null;

                // Detach the old geometry first so its later edits no longer repaint this layer,
                // then invalidate where it was drawn so it is erased.
                if (m_geometry != null)
                {
                    m_geometry.GeometryChanged -= OnGeometryChanged;
                    m_geometry.CurrentCoordinateIndexChanged -= OnGeometryCurrentVertexChanged;
                    this.OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(m_geometry.GetExtent())));
                }
                m_geometry = value;

                // Subscribe, record the starting extent and invalidate it so the new shape is
                // painted.
                if (m_geometry != null)
                {
                    m_geometry.GeometryChanged += OnGeometryChanged;
                    m_geometry.CurrentCoordinateIndexChanged += OnGeometryCurrentVertexChanged;
                    m_currentEnvelope = m_geometry.GetExtent();
                    this.OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(m_currentEnvelope)));
                }

                // Raised after all state is updated, including when the geometry was cleared to
                // null.
                OnGeometrySet(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Bag of DisplayGeometry that should be drawn along with sketched geometry.
        /// </summary>
        public IList<Geometry> GeometryBag
        {
            // The live list is returned; adding or removing entries does not raise DataChanged, so
            // callers must trigger a repaint themselves.
            get { return m_geometryBag; }
        }

        /// <summary>
        /// Returns the Envelope that is larger by Fringe. This helps in ensuring that the dirty rectangle is 
        /// is invalidated by additional pixels to support FringeSize of symbol drawing.
        /// </summary>
        /// <param name="envelope">The envelope to grow by fringe</param>
        /// <returns>The new envelope</returns>
        private Envelope GetEnvelopeWithFringe(Envelope envelope)
        {
            Envelope newEnvelope = new Envelope(envelope);
            // Without a map there is no pixel to map conversion, so the envelope is returned
            // without a fringe.
            if (this.Map == null)
            {
                return newEnvelope;
            }

            // FringeSize is in pixels and is converted to map units, then halved. For example, a
            // fringe of 10 pixels at 0.5 map units per pixel gives 5 map units, and 2.5 is passed
            // to Resize.
            double fringe = this.Map.ToMap(this.FringeSize) * 0.5;
            newEnvelope = newEnvelope.Resize(fringe, fringe);
            return newEnvelope;
        }


        /// <summary>
        /// Replacing any of these symbols neither disposes the previous one nor repaints; Dispose
        /// only disposes the symbols held at that time.
        /// </summary>
        private Symbol m_partSymbol;
        /// <summary>
        /// The symbol used to draw the current Geometry
        /// </summary>
        public Symbol PartSymbol
        {
            get { return m_partSymbol; }
            set { m_partSymbol = value; }
        }

        private Symbol m_vertexSymbol;
        /// <summary>
        /// The symbol used to draw Vertex of the current Geometry
        /// </summary>
        public Symbol VertexSymbol
        {
            get { return m_vertexSymbol; }
            set { m_vertexSymbol = value; }
        }

        private Symbol m_selectedVertexSymbol;
        /// <summary>
        /// The symbol used to draw the selected vertex of the current Geometry
        /// </summary>
        public Symbol SelectedVertexSymbol
        {
            get { return m_selectedVertexSymbol; }
            set { m_selectedVertexSymbol = value; }
        }

        #endregion

        #region Private Methods

        private void OnGeometrySet(EventArgs e)
        {
            if (GeometrySet != null)
            {
                GeometrySet(this, e);
            }
        }

        private void OnGeometryChanged(object sender, GeometryChangedEventArgs e)
        {
            // Keep the previous extent before it is overwritten, so the union covers both where
            // the shape was and where it is now. If only the new extent were invalidated, a
            // shrinking shape would leave traces.
            Envelope sketchingEnvelope = new Envelope(m_currentEnvelope);
            m_currentEnvelope = m_geometry.GetExtent();
            sketchingEnvelope.Union(m_currentEnvelope);
            this.OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(sketchingEnvelope)));
        }

        /// <summary>
        /// A change of the selected vertex moves the highlight, so the same old plus new area is
        /// repainted.
        /// </summary>
        private void OnGeometryCurrentVertexChanged(object sender, EventArgs e)
        {
            Envelope sketchingEnvelope = new Envelope(m_currentEnvelope);
            m_currentEnvelope = m_geometry.GetExtent();
            sketchingEnvelope.Union(m_currentEnvelope);
            this.OnDataChanged(new DataChangedEventArgs(GetEnvelopeWithFringe(sketchingEnvelope)));
        }

        internal void DrawSketch(Display display)
        {
            if (display == null)
            {
                throw new ArgumentNullException("display");
            }

            //Draw bag
            foreach (Geometry geometry in this.GeometryBag)
            {
                this.DrawGeometry(geometry, display, false);
            }
          
            if (this.Geometry == null)
            {
                return;
            }

            //Draw current sketch geometry
            this.DrawGeometry(this.Geometry, display, true);

            //Draw current vertex
            if (this.Geometry.CurrentCoordinateIndex >= 0)
            {
                // Drawn last so the selected marker covers the ordinary vertex marker at the same
                // spot.
                this.m_selectedVertexSymbol.DrawPoint(display, this.Geometry.CurrentPart[this.Geometry.CurrentCoordinateIndex]);
            }
        }

        private void DrawGeometry(Geometry geometry, Display display, bool drawCurrentPart)
        {
            if (geometry == null)
                return;

            int partCount = geometry.Parts.Count;
            if (partCount == 0)
                return;

            // Only polylines and polygons get the part symbol; other geometry types show their
            // vertices only.
            GeometryType gt = geometry.GeometryType;

            switch (gt)
            {
                case GeometryType.Polyline:
                case GeometryType.Polygon:
                    this.m_partSymbol.Draw(display, geometry);

                    if (geometry.CurrentPart != null)
                    {
                        if(drawCurrentPart)
                        {
                            // While the current part is still short (a ring under 4 coordinates or
                            // a path under 3), it is also drawn as a plain line. This happens only
                            // for the sketch geometry, never for bag entries.
                            if ((geometry.CurrentPart.IsARing && geometry.CurrentPart.Count < 4) || (!geometry.CurrentPart.IsARing && geometry.CurrentPart.Count < 3))
                            {
                                this.m_partSymbol.DrawLine(display, geometry.CurrentPart);
                            }
                        }
                    }

                    break;
                default:
                    break;
            }

            // Vertices are drawn for every part of every geometry type, including bag entries.
            foreach (CoordinateCollection coordinates in geometry.Parts)
            {
                this.DrawVertices(display, coordinates);
            }
        }

        internal void DrawVertices(Display display, CoordinateCollection coordinates)
        {
            if (coordinates == null || coordinates.Count == 0)
            {
                return;
            }

            this.m_vertexSymbol.DrawMultipoint(display, coordinates);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Pass in the coordinate that is typically clicked on the client display and query and determine which
        /// shape part this is perceived to have selected.  This method is useful when you wish that
        /// the layer have visibility of what shape part you are actively moving around, when, for example,
        /// creating Polyline as multi-parts or Polygon as multi-parts (with or without interior rings) or
        /// a combination of the two (each part being either a Polyline or Polygon).
        /// </summary>
        /// <param name="coordinate">Coordinate that is typically clicked on the client display</param>
        /// <returns>The ordinal index value of the shape part identified as being under the cursor,
        /// or -1 if there is no geometry.</returns>
        public int GetClosestPart(Coordinate coordinate)
        {
            // -1 for a missing or empty geometry. Only the part index is returned; the nearest
            // coordinate, vertex index and distance are discarded.
            if (m_geometry == null || m_geometry.IsEmpty)
            {
                return -1;
            }

            Coordinate nearestCoordinate = new Coordinate();
            double distance = 0;

            int partOfClosest = -1;
            int vertexIdOfClosest = -1;

            m_geometry.GetNearestCoordinate(coordinate, nearestCoordinate, ref partOfClosest, ref vertexIdOfClosest, ref distance);

            return partOfClosest;
        }

        #endregion

        #region overridden base methods

        /// <summary>
        /// Gets the fringe size of the layer. Fringe size defines the distance to be added for 
        /// invalidating the rectangle around data to display.
        /// </summary>
        public int FringeSize
        {
            get
            {
                // The largest fringe of the vertex and selected vertex symbols; the part symbol is
                // not included. This is 0 when neither symbol has paint operations.
                int fringeSize = 0;
                foreach (PaintOperation pmo in this.VertexSymbol)
                {
                    if (pmo.FringeSize > fringeSize)
                    {
                        fringeSize = pmo.FringeSize;
                    }
                }

                foreach (PaintOperation pmo in this.SelectedVertexSymbol)
                {
                    if (pmo.FringeSize > fringeSize)
                    {
                        fringeSize = pmo.FringeSize;
                    }
                }

                return fringeSize;
            }
        }

        /// <summary>
        /// Helper to dispose resources used in SketchGraphicLayer. 
        /// </summary>
        /// <param name="disposing">Whether it is called on Dipose by the Caller or as a part of 
        /// Finalizer</param>
        [SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods", MessageId = "0", Justification = "HelperFunction")]
        protected override void Dispose(bool disposing)
        {
            // Symbols are disposed and released only on an explicit Dispose. base.Dispose runs in
            // finally, so it still runs if a symbol's Dispose throws.
            try
            {
                if (disposing)
                {
                    if (m_partSymbol != null)
                    {
                        m_partSymbol.Dispose();
                    }
                    m_partSymbol = null;

                    if (m_vertexSymbol != null)
                    {
                        m_vertexSymbol.Dispose();
                    }
                    m_vertexSymbol = null;

                    if (m_selectedVertexSymbol != null)
                    {
                        m_selectedVertexSymbol.Dispose();
                    }
                    m_selectedVertexSymbol = null;

                    if (m_geometry != null)
                    {
                        m_geometry.GeometryChanged -= OnGeometryChanged;
                        m_geometry.CurrentCoordinateIndexChanged -= OnGeometryCurrentVertexChanged;
                    }
                    m_geometry = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        #endregion

        /// <summary>
        /// External version of drawing the content.
        /// </summary>
        /// <param name="display">Display to draw on</param>
        protected internal override void Draw(Display display)
        {
            this.DrawSketch(display);
        }

        /// <summary>
        /// Occurs when the Geometry is set.
        /// </summary>
        public event EventHandler GeometrySet;
    }
}
