/*
 * Provides WPF map-editing pieces: three sketch tools that change a selected geometry in response
 * to map mouse events, and a Canvas that draws a collection of geometries. InsertVertexSketchTool
 * picks a vertex with one click and inserts a coordinate with the next. EnvelopeSketchTool drags a
 * four-corner rubber-band polygon and publishes its extent on release. AddVertexSketchTool appends
 * a coordinate when a press and release do not amount to a pan. The tools reach geometries through
 * GraphicLayer, whose GeometryCollection holds geometries, drawing geometries and client-space
 * vertex lists at matching indexes; its GeometryUpdated event triggers a redraw.
 */
using System;
namespace ESRI.ArcGIS.Mobile.WPF
{
    using System.Linq;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Controls;
    using System.Windows.Media;
    using System.ComponentModel;

    using ESRI.ArcGIS.Mobile.Geometries;
    using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;
    using Point = System.Windows.Point;

    /// <summary>
    /// Insert a vertex on an edge of a geometry.
    /// </summary>
    public class InsertVertexSketchTool : SketchTool
    {
        /// <summary>
        /// Set when a mouse-down lands on a valid vertex of SelectedGeometry and cleared by the
        /// next mouse-down, which inserts a coordinate. While false, both anchor getters return
        /// null and mouse-move keeps retargeting the nearest coordinate.
        /// </summary>
        private bool _isVertexSelected;

        /// <summary>
        /// Find the nearest point on the current geometry.  If a vertex
        /// of a geometry is close, go into edit vertex mode.
        /// </summary>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            // With nothing selected, the click is left unhandled for other listeners.
            if (this.SelectedGeometry == null)
            {
                return;
            }

            if (this._isVertexSelected == true)
            {
                // The part and coordinate indexes chosen by the earlier click are still on the
                // geometry when InsertCoordinate runs, so the new coordinate goes in relative to
                // that vertex.
                this.SelectedGeometry.InsertCoordinate(e.MapCoordinate);
                this._isVertexSelected = false;
            }
            else
            {
                // Check to see if the user clicked on an exisiting
                // coordinate first - set the part index and coordinate index
                // and allow movement of this vertex
                int partIndex = -1;
                // All three out values start at sentinels, and partIndex is later checked against
                // -1 to tell whether GetNearestCoordinate reported a part.
                int coordinateIndex = -1;
                double offset = double.MinValue;
                Coordinate nearestCoordinate = new Coordinate();
                this.SelectedGeometry.GetNearestCoordinate(e.MapCoordinate, nearestCoordinate, ref partIndex, ref coordinateIndex, ref offset);
                if (partIndex != -1)
                {
                    this.SelectedGeometry.CurrentPartIndex = partIndex;
                    // CurrentPart is read after CurrentPartIndex is set, so this checks the index
                    // against the newly chosen part. An index of -1 or Count leaves the part
                    // selected but no vertex flagged, and the next click searches again.
                    if (coordinateIndex >= 0 && coordinateIndex < this.SelectedGeometry.CurrentPart.Count)
                    {
                        this.SelectedGeometry.CurrentCoordinateIndex = coordinateIndex;
                        this._isVertexSelected = true;
                    }
                }
            }

            // Redraws so the anchor lines reflect the new selection or the inserted coordinate.
            this.InvalidateVisual();    //Don't reset the _isVertexSelected boolean

            e.Handled = true;
        }

        /// <summary>
        /// Update the vertex position and make sure there is a quad forming
        /// a polygon
        /// </summary>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (this.SelectedGeometry == null)
            {
                return;
            }

            // Before a vertex is picked, hovering moves the geometry's current part and coordinate
            // to whatever GetNearestCoordinate reports. Unlike mouse-down, there is no check on
            // the returned indexes here.
            if (this._isVertexSelected == false)
            {
                Coordinate nearestCoordinate = new Coordinate();
                int partIndex = -1;
                int coordinateIndex = -1;
                double offset = double.MinValue;
                this.SelectedGeometry.GetNearestCoordinate(e.MapCoordinate, nearestCoordinate, ref partIndex, ref coordinateIndex, ref offset);

                this.SelectedGeometry.CurrentPartIndex = partIndex;
                this.SelectedGeometry.CurrentCoordinateIndex = coordinateIndex;
            }
            else
            {
                //Just in case we are drawing a quad which is switched to a polygon
                this.InvalidateVisual();
            }
        }

        /// <summary>
        /// First anchor coordinate
        /// </summary>
        protected override Coordinate GetFirstAnchorCoordinate()
        {
            // Anchors are shown only between the picking click and the inserting click, and only
            // for lines and polygons.
            if (this._isVertexSelected == false)
            {
                return null;
            }

            if (this.SelectedGeometry.GeometryType != GeometryType.Polyline &&
                this.SelectedGeometry.GeometryType != GeometryType.Polygon)
            {
                return null;
            }

            if (this.SelectedGeometry.CurrentPart == null ||
                this.SelectedGeometry.CurrentPart.Count == 0)
            {
                return null;
            }

            // A negative current index falls back to the last vertex of the part, so the indexing
            // below never goes below zero.
            if (this.SelectedGeometry.CurrentCoordinateIndex < 0)
            {
                this.SelectedGeometry.CurrentCoordinateIndex = this.SelectedGeometry.CurrentPart.Count - 1;
            }

            int vIndex = 0;
            switch (this.SelectedGeometry.GeometryType)
            {
                case GeometryType.Polyline:
                    // For a line, the first anchor is the vertex before the current one. At index
                    // 0 there is no earlier vertex, so vertex 0 itself is used.
                    if (this.SelectedGeometry.CurrentCoordinateIndex == 0)
                    {
                        vIndex = this.SelectedGeometry.CurrentCoordinateIndex;
                    }
                    else
                    {
                        vIndex = this.SelectedGeometry.CurrentCoordinateIndex - 1;
                    }
                    break;
                case GeometryType.Polygon:
                    // For a polygon ring, index 0 wraps around to Count - 2. With 5 coordinates
                    // and index 0, the anchor is vertex 3. A one-coordinate ring uses vertex 0.
                    if (this.SelectedGeometry.CurrentCoordinateIndex == 0)
                    {
                        if (this.SelectedGeometry.CurrentPart.Count == 1)
                        {
                            vIndex = 0;
                        }
                        else
                        {
                            vIndex = this.SelectedGeometry.CurrentPart.Count - 2;
                        }
                    }
                    else
                    {
                        vIndex = this.SelectedGeometry.CurrentCoordinateIndex - 1;
                    }
                    break;
                default:
                    return null;
            }

            return this.SelectedGeometry.CurrentPart[vIndex];
        }

        /// <summary>
        /// Second anchor coordinate
        /// </summary>
        protected override Coordinate GetSecondAnchorCoordinate()
        {
            // Same guards as the first anchor, except an empty part is not rejected here. The
            // Count > 1 test below covers that case.
            if (this._isVertexSelected == false)
            {
                return null;
            }

            if (this.SelectedGeometry.GeometryType != GeometryType.Polyline &&
                this.SelectedGeometry.GeometryType != GeometryType.Polygon)
            {
                return null;
            }

            if (this.SelectedGeometry.CurrentPart == null)
            {
                return null;
            }

            Coordinate secondAnchor = null;
            if (this.SelectedGeometry.CurrentPart.Count > 1)
            {
                switch (this.SelectedGeometry.GeometryType)
                {
                    // A line at index 0 gets no second anchor, so only one anchor is given at its
                    // start. For index 2, the anchors are vertices 1 and 2, the edge around the
                    // picked vertex.
                    case GeometryType.Polyline:
                        if (this.SelectedGeometry.CurrentCoordinateIndex > 0)
                        {
                            secondAnchor = this.SelectedGeometry.CurrentCoordinate;
                        }
                        break;
                    case GeometryType.Polygon:
                        // A polygon always pairs the current vertex with the one before it,
                        // wrapping at index 0 as in the first anchor.
                        secondAnchor = this.SelectedGeometry.CurrentCoordinate;
                        break;
                    default:
                        break;
                }
            }

            return secondAnchor;
        }
    }

    /// <summary>
    /// Envelope sketch tool
    /// </summary>
    public class EnvelopeSketchTool : SketchTool
    {
        /// <summary>
        /// True only between a handled mouse-down and the matching mouse-up. Move and up events do
        /// nothing outside that window.
        /// </summary>
        private bool _isRubberBanding;
        /// <summary>
        /// Four-corner polygon shown in the graphic layer while dragging. Corner 0 stays at the
        /// press point and corner 2 follows the pointer.
        /// </summary>
        private Polygon _rubberBandPolygon;
        public EnvelopeSketchTool()
        {
        }

        /// <summary>
        /// Completed Envelope
        /// </summary>
        public Envelope Envelope
        {
            get;
            private set;
        }

        /// <summary>
        /// Envelope is complete
        /// </summary>
        public event EventHandler SketchCompleted;

        /// <summary>
        /// Mouse down event
        /// </summary>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            if (!IsActivated)
            {
                return;
            }

            // Cleared on every press so readers see null until the drag completes.
            this.Envelope = null;

            // Removes any rubber band left in the layer from an earlier press before a new one is
            // built.
            if (this._rubberBandPolygon != null)
            {
                if (this.GraphicLayer.GeometryBag.Contains(this._rubberBandPolygon))
                {
                    this.GraphicLayer.GeometryBag.Remove(this._rubberBandPolygon);
                }
            }

            this._rubberBandPolygon = new Polygon();
            // Each corner is its own new Coordinate built from the press point, so mouse-move can
            // change X or Y of one corner without touching the others.
            this._rubberBandPolygon.InsertCoordinate(new Coordinate(e.MapCoordinate));
            this._rubberBandPolygon.InsertCoordinate(new Coordinate(e.MapCoordinate));
            this._rubberBandPolygon.InsertCoordinate(new Coordinate(e.MapCoordinate));
            this._rubberBandPolygon.InsertCoordinate(new Coordinate(e.MapCoordinate));
            this.GraphicLayer.GeometryBag.Add(this._rubberBandPolygon);
            // Selecting the rubber band makes GraphicLayer draw it last, with the selection pen
            // and fill.
            this.GraphicLayer.SelectedGeometry = this._rubberBandPolygon;
            this._isRubberBanding = true;

            e.Handled = true;
        }

        /// <summary>
        /// Mouse move event
        /// </summary>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!IsActivated)
            {
                return;
            }

            if (!this._isRubberBanding)
            {
                return;
            }

            // Corner 1 takes the pointer's X, corner 3 its Y, and corner 2 both. Press at (10,20)
            // and move to (30,5) gives corners (10,20), (30,20), (30,5), (10,5).
            this._rubberBandPolygon.CurrentPart[1].X = e.MapCoordinate.X;
            this._rubberBandPolygon.CurrentPart[2].X = e.MapCoordinate.X;
            this._rubberBandPolygon.CurrentPart[2].Y = e.MapCoordinate.Y;
            this._rubberBandPolygon.CurrentPart[3].Y = e.MapCoordinate.Y;
            e.Handled = true;
        }

        /// <summary>
        /// Mouse up event
        /// </summary>
        protected override void OnMapMouseButtonUp(MapMouseEventArgs e)
        {
            if (!IsActivated)
            {
                return;
            }

            if (!this._isRubberBanding)
            {
                return;
            }

            // The selection is cleared and the polygon removed before its Extent is read. The
            // fields are reset before the event fires, so handlers see the finished Envelope and a
            // tool ready for the next press.
            this.GraphicLayer.SelectedGeometry = null;
            this.GraphicLayer.GeometryBag.Remove(this._rubberBandPolygon);
            this.Envelope = this._rubberBandPolygon.Extent;
            this._rubberBandPolygon = null;
            this._isRubberBanding = false;

            this.OnSketchCompleted();

            e.Handled = true;
        }

        /// <summary>
        /// Raises the global envelope complete event.
        /// </summary>
        private void OnSketchCompleted()
        {
            // The handler is invoked only when someone has subscribed.
            if (SketchCompleted != null)
            {
                SketchCompleted(this, EventArgs.Empty);
            }
        }
    }

    /// <summary>
    /// Add a vertex to an existing geometry
    /// </summary>
    public class AddVertexSketchTool : SketchTool
    {
        /// <summary>
        /// Client pixel position of the last press, compared with the release position to tell a
        /// tap from a pan.
        /// </summary>
        private System.Drawing.Point _tapLocation;
        private System.Drawing.Point _currentLocation;

        /// <summary>
        /// First anchor point for lines and polygons
        /// </summary>
        protected override Coordinate GetFirstAnchorCoordinate()
        {
            // The rubber band for lines and polygons starts at the geometry's current coordinate.
            if (this.IsActivated && this.SelectedGeometry == null)
            {
                return null;
            }

            if (this.SelectedGeometry.GeometryType != GeometryType.Polyline &&
                this.SelectedGeometry.GeometryType != GeometryType.Polygon)
            {
                return null;
            }

            if (this.SelectedGeometry.CurrentPart == null ||
                this.SelectedGeometry.CurrentPart.Count == 0)
            {
                return null;
            }

            return this.SelectedGeometry.CurrentCoordinate;
        }

        /// <summary>
        /// For polygons, the last anchor point is the first point in the current ring
        /// </summary>
        protected override Coordinate GetSecondAnchorCoordinate()
        {
            if (this.IsActivated && this.SelectedGeometry == null)
            {
                return null;
            }

            // Only polygons get a second anchor, their ring's first coordinate. Lines get one
            // anchor.
            if (this.SelectedGeometry.GeometryType != GeometryType.Polygon)
            {
                return null;
            }

            if (this.SelectedGeometry.CurrentPart == null)
            {
                return null;
            }

            if (this.SelectedGeometry.CurrentPart.Count < 1)
            {
                return null;
            }

            return this.SelectedGeometry.CurrentPart[0];
        }

        /// <summary>
        /// Mouse Up event
        /// </summary>
        protected override void OnMapMouseButtonUp(MapMouseEventArgs e)
        {
            this._currentLocation = e.Location;

            // When Map.CanPan reports false for the movement from press to release, the gesture
            // counts as a tap and a coordinate is added at the release point. Otherwise nothing is
            // added.
            if (this.GraphicLayer.Map.CanPan(new Point(this._tapLocation.X, this._tapLocation.Y), new Point(this._currentLocation.X, this._currentLocation.Y)) == false)
            {
                if (!this.IsActivated)
                {
                    return;
                }

                if (this.SelectedGeometry == null)
                {
                    return;
                }

                // Point, Multipoint, Polyline and Polygon all call AddCoordinate. Any other
                // geometry type is ignored.
                switch (this.SelectedGeometry.GeometryType)
                {
                    case GeometryType.Point:
                       this.SelectedGeometry.AddCoordinate(e.MapCoordinate);
                        break;
                    case GeometryType.Multipoint:
                    case GeometryType.Polyline:
                    case GeometryType.Polygon:
                        this.SelectedGeometry.AddCoordinate(e.MapCoordinate);
                        break;
                    default:
                        break;
                }
            }

            // The event is marked handled and passed to the base on every release, whether or not
            // a coordinate was added.
            e.Handled = true;
            base.OnMapMouseButtonUp(e);
        }

        /// <summary>
        /// Mouse Down event
        /// </summary>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            // Recorded before the base call so the release handler can compare against it.
            this._tapLocation = e.Location;
            e.Handled = true;
            base.OnMapMouseButtonDown(e);
        }
    }

    /// <summary>
    /// Displays and holds Geometry.
    /// </summary>
    public class GraphicLayer : Canvas, IMapGraphicLayer
    {
        /// <summary>
        /// Owns the geometries together with the DrawingGeometries and Vertices lists that OnRender
        /// and FindGeometry index by the same position. Map, PointSize and SelectedGeometry pass
        /// straight through to it.
        /// </summary>
        private GeometryCollection _geometryBag;
        public GraphicLayer()
        {
            // Defaults are set through the dependency-property setters, so styles or bindings can
            // override them later.
            this.Fill = Brushes.Green;
            this.DrawingPen = new System.Windows.Media.Pen(Brushes.DarkGreen, 2);
            this.VertexFill = Brushes.Blue;
            this.VertexPen = new System.Windows.Media.Pen(Brushes.Black, 2);
            this.SelectedVertexFill = Brushes.IndianRed;
            this.SelectedVertexPen = new System.Windows.Media.Pen(Brushes.DarkRed, 4);
            this.SelectionPen = new System.Windows.Media.Pen(Brushes.DarkRed, 2);
            this.SelectionFill = Brushes.OrangeRed;
            this.FillOpacity = 0.8;
            this.PointSize = 5;
            this.DrawVertexes = true;
            this.VertexSize = 8.0;
            this.SelectedVertexSize = 12.0;
            this._geometryBag = new GeometryCollection();
            // Any change reported by the collection invalidates this canvas, which leads to
            // OnRender.
            this._geometryBag.GeometryUpdated += new EventHandler<EventArgs>(GeometryBag_GeometryUpdated);
        }

        #region Public Properties

        /// <summary>
        /// The brush used to fill polygons
        /// </summary>
        public System.Windows.Media.Brush Fill
        {
            get
            {
                return (System.Windows.Media.Brush)this.GetValue(FillProperty);
            }
            set
            {
                this.SetValue(FillProperty, value);
            }
        }

        /// <summary>
        /// The opacity of the fill color
        /// translucent to opaque = 0 <= x <= 1
        /// </summary>
        public double FillOpacity
        {
            // OnRender pushes this value as the opacity of the whole layer, so it also applies to
            // outlines and vertex squares, not only to fills.
            get
            {
                return (double)this.GetValue(FillOpacityProperty);
            }
            set
            {
                this.SetValue(FillOpacityProperty, value);
            }
        }

        /// <summary>
        /// The pen used to draw the outline of the polygon or the
        /// color of a line
        /// </summary>
        public System.Windows.Media.Pen DrawingPen
        {
            get
            {
                return (System.Windows.Media.Pen)this.GetValue(PenProperty);
            }
            set
            {
                this.SetValue(PenProperty, value);
            }
        }

        /// <summary>
        /// The pen used to draw the vertex outline
        /// </summary>
        public System.Windows.Media.Pen VertexPen
        {
            get
            {
                return (System.Windows.Media.Pen)this.GetValue(VertexPenProperty);
            }
            set
            {
                this.SetValue(VertexPenProperty, value);
            }
        }

        /// <summary>
        /// The brush used to fill a vertex
        /// </summary>
        public System.Windows.Media.Brush VertexFill
        {
            get
            {
                return (System.Windows.Media.Brush)this.GetValue(VertexFillProperty);
            }
            set
            {
                this.SetValue(VertexFillProperty, value);
            }
        }

        /// <summary>
        /// The pen used to draw the vertex outline
        /// </summary>
        public System.Windows.Media.Pen SelectedVertexPen
        {
            get
            {
                return (System.Windows.Media.Pen)this.GetValue(SelectedVertexPenProperty);
            }
            set
            {
                this.SetValue(SelectedVertexPenProperty, value);
            }
        }

        /// <summary>
        /// The brush used to fill a vertex
        /// </summary>
        public System.Windows.Media.Brush SelectedVertexFill
        {
            get
            {
                return (System.Windows.Media.Brush)this.GetValue(SelectedVertexFillProperty);
            }
            set
            {
                this.SetValue(SelectedVertexFillProperty, value);
            }
        }

        /// <summary>
        /// The pen used to draw the entire backdrop geometry outline 
        /// </summary>
        public System.Windows.Media.Pen SelectionPen
        {
            get
            {
                return (System.Windows.Media.Pen)this.GetValue(SelectionPenProperty);
            }
            set
            {
                this.SetValue(SelectionPenProperty, value);
            }
        }

        /// <summary>
        /// The brush used to fill the entire backdrop geometry
        /// </summary>
        public System.Windows.Media.Brush SelectionFill
        {
            get
            {
                return (System.Windows.Media.Brush)this.GetValue(SelectionFillProperty);
            }
            set
            {
                this.SetValue(SelectionFillProperty, value);
            }
        }

        /// <summary>
        /// Contains geometry
        /// </summary>
        public IList<Geometry> GeometryBag
        {
            get
            {
                return this._geometryBag;
            }
        }

        /// <summary>
        /// Associated map
        /// </summary>
        public Map Map
        {
            get
            {
                return this._geometryBag.Map;
            }
            set
            {
                this._geometryBag.Map = value;
            }
        }

        /// <summary>
        /// If coordinates (including in parts) should be drawn in geometry
        /// </summary>
        public bool DrawVertexes
        {
            get;
            set;
        }

        /// <summary>
        /// Size of a regular vertex
        /// </summary>
        public double VertexSize
        {
            get;
            set;
        }

        /// <summary>
        /// Size of a selected vertex
        /// </summary>
        public double SelectedVertexSize
        {
            get;
            set;
        }

        /// <summary>
        /// Size in client coordinate pixels of Points
        /// </summary>
        public double PointSize
        {
            get
            {
                // double.MinValue is returned when there is no collection. The setter ignores
                // values in that case.
                if (this._geometryBag == null)
                {
                    return double.MinValue;
                }
                return this._geometryBag.PointSize;
            }
            set
            {
                if (this._geometryBag == null)
                {
                    return;
                }
                this._geometryBag.PointSize = value;
            }
        }

        /// <summary>
        /// Currently Selected Geometry
        /// </summary>
        public Geometry SelectedGeometry
        {
            get
            {
                return this._geometryBag.SelectedGeometry;
            }
            set
            {
                this._geometryBag.SelectedGeometry = value;
            }
        }
        #endregion

        #region Dependency Properties

        public static readonly DependencyProperty FillProperty = DependencyProperty.Register(
          "Fill", typeof(System.Windows.Media.Brush), typeof(GraphicLayer));

        public static readonly DependencyProperty PenProperty = DependencyProperty.Register(
          "DrawingPen", typeof(System.Windows.Media.Pen), typeof(GraphicLayer));

        public static readonly DependencyProperty VertexPenProperty = DependencyProperty.Register(
          "VertexPen", typeof(System.Windows.Media.Pen), typeof(GraphicLayer));

        public static readonly DependencyProperty VertexFillProperty = DependencyProperty.Register(
          "VertexFill", typeof(System.Windows.Media.Brush), typeof(GraphicLayer));

        public static readonly DependencyProperty SelectedVertexPenProperty = DependencyProperty.Register(
          "SelectedVertexPen", typeof(System.Windows.Media.Pen), typeof(GraphicLayer));

        public static readonly DependencyProperty SelectedVertexFillProperty = DependencyProperty.Register(
          "SelectedVertexFill", typeof(System.Windows.Media.Brush), typeof(GraphicLayer));

        public static readonly DependencyProperty SelectionPenProperty = DependencyProperty.Register(
          "SelectionPen", typeof(System.Windows.Media.Pen), typeof(GraphicLayer));

        public static readonly DependencyProperty SelectionFillProperty = DependencyProperty.Register(
          "SelectionFill", typeof(System.Windows.Media.Brush), typeof(GraphicLayer));

        public static readonly DependencyProperty FillOpacityProperty = DependencyProperty.Register(
          "FillOpacity", typeof(double), typeof(GraphicLayer));
        #endregion

        /// <summary>
        /// Triggers a redraw whenever the collection reports a geometry change.
        /// </summary>
        private void GeometryBag_GeometryUpdated(object sender, EventArgs e)
        {
            this.InvalidateVisual();
        }

        /// <summary>
        /// Draws the vertices for Points, Multipoints, Lines, and the entire geometry. 
        /// </summary>
        private void DrawLineVertex(DrawingContext dc, System.Collections.Generic.List<System.Windows.Point> points, System.Windows.Media.Brush brush, System.Windows.Media.Pen pen, bool checkSelectedVertex)
        {
            // Half the size is used as an offset so each square is centered on its vertex.
            // VertexSize 8 at (100,50) gives the rect (96,46,8,8).
            double radius = this.VertexSize * 0.5;
            if (checkSelectedVertex == true && this.SelectedGeometry.CurrentCoordinate != null)
            {
                // The current coordinate is converted to client pixels and compared exactly with
                // each vertex point. Only an exact match is drawn with the selected size and
                // styling.
                System.Drawing.Point cp = this.Map.ToClient(this.SelectedGeometry.CurrentCoordinate);
                Point pcp = new Point(cp.X, cp.Y);

                foreach (Point p in points)
                {
                    if (pcp == p)
                    {
                        // A null selected pen or fill falls back to the normal one passed in.
                        System.Windows.Media.Pen selectedPen = (this.SelectedVertexPen == null) ? pen : this.SelectedVertexPen;
                        System.Windows.Media.Brush selectedBrush = (this.SelectedVertexFill == null) ? brush : this.SelectedVertexFill;
                        radius = this.SelectedVertexSize * 0.5;
                        dc.DrawRectangle(selectedBrush, selectedPen, new Rect(p.X - radius, p.Y - radius, this.SelectedVertexSize, this.SelectedVertexSize));
                    }
                    else
                    {
                        dc.DrawRectangle(brush, pen, new Rect(p.X - radius, p.Y - radius, this.VertexSize, this.VertexSize));
                    }
                }
            }
            else
            {
                foreach (Point p in points)
                {
                    dc.DrawRectangle(brush, pen, new Rect(p.X - radius, p.Y - radius, this.VertexSize, this.VertexSize));
                }
            }
        }

        /// <summary>
        /// On render
        /// </summary>
        protected override void OnRender(DrawingContext dc)
        {
            // The finally block makes base.OnRender run even on the early return and on
            // exceptions.
            try
            {
                // Returning before PushOpacity means there is nothing to Pop.
                if (this._geometryBag.Count <= 0)
                {                    
                    return;
                }

                // Everything drawn below is affected by this opacity until the Pop at the end of
                // the try block.
                dc.PushOpacity(this.FillOpacity);                  
                foreach (Geometry g in this._geometryBag)
                {
                    if (g != null)
                    {                        
                        // The selected geometry is skipped in this pass and drawn afterwards, so
                        // it appears on top of the others.
                        if (object.ReferenceEquals(this.SelectedGeometry, g) == false)
                        {                            
                            // The geometry's position in the bag picks its drawing geometry and
                            // vertex list from the parallel lists.
                            int index = this.GeometryBag.IndexOf(g);                            
                            System.Windows.Media.Geometry drawingGeometry = this._geometryBag.DrawingGeometries[index];                            
                            // Non-lines are filled and outlined. Vertex squares are added only for
                            // types other than Point and Multipoint.
                            if (g.GeometryType != GeometryType.Polyline)
                            {
                                dc.DrawGeometry(this.Fill, this.DrawingPen, drawingGeometry);
                                if (this.DrawVertexes == true && g.GeometryType != GeometryType.Point && g.GeometryType != GeometryType.Multipoint)
                                {
                                    System.Collections.Generic.List<Point> points = this._geometryBag.Vertices[index];
                                    DrawLineVertex(dc, points, this.VertexFill, this.VertexPen, false);
                                }
                            }
                            else
                            {
                                // Lines are drawn with a null brush, so only the stroke shows.
                                dc.DrawGeometry(null, this.DrawingPen, drawingGeometry);
                                if (this.DrawVertexes == true)
                                {
                                    System.Collections.Generic.List<Point> points = this._geometryBag.Vertices[index];
                                    DrawLineVertex(dc, points, this.VertexFill, this.VertexPen, false);
                                }
                            }                            
                        }
                    }
                }

                if (this.SelectedGeometry != null)              
                {                    
                    // A null selection pen or fill falls back to the normal drawing pen or fill.
                    System.Windows.Media.Pen selectedPen = (this.SelectionPen == null) ? this.DrawingPen : this.SelectionPen;
                    System.Windows.Media.Brush selectedFill = (this.SelectionFill == null) ? this.Fill : this.SelectionFill;                    
                    int index = this.GeometryBag.IndexOf(this.SelectedGeometry);
                    System.Windows.Media.Geometry drawingGeometry = this._geometryBag.DrawingGeometries[index];
                    if (this.SelectedGeometry.GeometryType != GeometryType.Polyline)
                    {
                        dc.DrawGeometry(selectedFill, selectedPen, drawingGeometry);
                        if (this.DrawVertexes == true && this.SelectedGeometry.GeometryType != GeometryType.Point && this.SelectedGeometry.GeometryType != GeometryType.Multipoint)
                        {
                            System.Collections.Generic.List<Point> points = this._geometryBag.Vertices[index];
                            // Passing true lets DrawLineVertex highlight the vertex at the
                            // selected geometry's current coordinate.
                            DrawLineVertex(dc, points, this.VertexFill, this.VertexPen, true);
                        }
                    }
                    else
                    {
                        dc.DrawGeometry(null, selectedPen, drawingGeometry);
                        if (this.DrawVertexes == true)
                        {
                            System.Collections.Generic.List<Point> points = this._geometryBag.Vertices[index];
                            DrawLineVertex(dc, points, this.VertexFill, this.VertexPen, true);
                        }
                    }
                }

                dc.Pop();
            }
            finally
            {
                base.OnRender(dc);
            }
        }

        /// <summary>
        /// Find the geometry with a fill area contining the point
        /// </summary>
        /// <param name="point">Coordinate in canvas coordinates</param>
        /// <returns>Geometry or null if geometry is not found</returns>
        public Geometry FindGeometry(Point point)
        {            
            // Drawing geometries are tested in collection order. The first whose fill contains the
            // canvas point wins, and its index maps back to the geometry. Null means no fill
            // contained the point.
            int i = -1;
            Geometry g = null;
            foreach (System.Windows.Media.Geometry dg in this._geometryBag.DrawingGeometries)
            {
                if (dg.FillContains(point) == true)
                {
                    i = this._geometryBag.DrawingGeometries.IndexOf(dg);
                    g = this._geometryBag[i];
                    break;
                }
            }
                        
            return g;
        }
    }
}

namespace ESRI.ArcGIS.Mobile {
    /// <summary>
    /// Assembly-qualified designer type names of the form "type, assembly, Culture=neutral", split
    /// across concatenated literals.
    /// </summary>
    internal static class Constants {
        
        /// <summary>
        /// mobile:GPSDisplayextensions
        /// </summary>
        public const string GpsDisplayDesigner = "ESRI.ArcGIS.Mobile.Designer.GpsDisplayDesigner, ESRI.ArcGIS.Mobile.Designer," +
            " Culture=neutral";
        
        /// <summary>
        /// mobile:MapActionextensions
        /// </summary>
        public const string MapActionDesigner = "ESRI.ArcGIS.Mobile.Designer.MapActionDesigner, ESRI.ArcGIS.Mobile.Designer, Cu" +
            "lture=neutral";
        
        /// <summary>
        /// mobile:MapGraphicLayerextensions
        /// </summary>
        public const string MapGraphicLayerDesigner = "ESRI.ArcGIS.Mobile.Designer.MapGraphicLayerDesigner, ESRI.ArcGIS.Mobile.Designe" +
            "r, Culture=neutral";
        
        /// <summary>
        /// mobile:MobileServiceConnectionextensions
        /// </summary>
        public const string MobileServiceConnectionDesigner = "ESRI.ArcGIS.Mobile.Designer.MobileServiceConnectionDesigner, ESRI.ArcGIS.Mobile" +
            ".Designer, Culture=neutral";
    }
}
namespace ESRI.ArcGIS.Mobile.WPF
{
    using System;
    using System.Drawing;
    using System.Windows;
    using System.Collections.Generic;

    using ESRI.ArcGIS.Mobile.Geometries;

    /// <summary>
    /// Constrained map movement
    /// </summary>
    public enum NavigationMode
    {
        /// <summary>
        /// Listed first, so it has value zero and is the enum's default value.
        /// </summary>
        None,
        ZoomIn,
        ZoomOut,
        Pan,
        Recenter
    }

    /// <summary>
    /// A map graphic layer that holds geometry. 
    /// </summary>
    public interface IMapGraphicLayer
    {
        /// <summary>
        /// The associated Map
        /// </summary>
        Map Map { get; set; }
    }
}
