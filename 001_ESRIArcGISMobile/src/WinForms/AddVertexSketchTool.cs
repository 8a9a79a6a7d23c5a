/*
 * Turns left clicks and the Enter key into new vertices of the active sketch, and can optionally
 * pan the map by dragging. A mouse down records the feedback coordinate. Moves then either update
 * that coordinate for the rubber band or, once a drag passes five pixels with panning allowed, pan
 * the map natively. A mouse up either ends the pan or adds a vertex through OnEnterOrClick and
 * AddVertex. The two anchor overrides supply the current vertex and its following neighbour, and
 * the rubber band is drawn between them and the feedback point.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.CoreApi;
using Point = System.Drawing.Point;
namespace ESRI.ArcGIS.Mobile.WinForms
{
    /// <summary>
    /// The AddVertexSketchTool is a derived class of the abstract SketchTool class.  When the AddVertexSketchTool is active 
    /// mouse and keyboard events are used to create vertices for the active sketch.
    /// </summary>
    public class AddVertexSketchTool : SketchTool
    {
        /// <summary>
        /// Creates a new AddVertexSketchTool
        /// </summary>
        public AddVertexSketchTool()
            : base(ESRI.ArcGIS.Mobile.Properties.Resources.AddVertexSketchTool)
        {
            // Defaults: snapping on, panning off, Enter adds vertices.
            this.UseSnappingEnvironment = true;
            this.AllowPanning = false;
            this.AllowAddVertexWithRocker = true;
        }

        /// <summary>
        /// Screen position of the last mouse move that updated the feedback rather than panning.
        /// </summary>
        Point _lastMousePoint;

        /// <summary>
        /// Gets or sets whether panning is to be allowed
        /// </summary>
        public bool AllowPanning { get; set; }

        /// <summary>
        /// Gets or sets whether vertices will be added when Enter key or Rocker Button is pressed.
        /// </summary>
        public bool AllowAddVertexWithRocker { get; set; }

        /// <summary>
        /// Inserts the feedback coordinate after the geometry's current coordinate and raises
        /// Completed. It does nothing when there is no sketch geometry or the feedback coordinate
        /// is null or empty.
        /// </summary>
        private void AddVertex()
        {
            if (this.SketchGraphicLayer == null || this.SketchGraphicLayer.Geometry == null)
                return;
       
            if (this.FeedbackCoordinate == null || this.FeedbackCoordinate.IsEmpty)
                return;

            this.SketchGraphicLayer.Geometry.InsertCoordinateAfter(this.FeedbackCoordinate);
            this.OnStatusChanged(SketchTool.Completed);
        }

        /// <summary>
        /// Screen point of the previous pan step; each pan moves by the offset from here.
        /// </summary>
        private Point _anchor = new Point();
        private bool _isMouseDown = false;
        private bool _drawFeedback = false;
        private bool _panInProgress = false;
        /// <summary>
        /// Screen point where the left button went down, used for the drag threshold.
        /// </summary>
        private Point _mouseDownPt = new Point();
        private bool _isDoubleClick;

        /// <summary>
        /// Marks a double click so that the mouse up that follows adds no extra vertex; the flag is
        /// cleared on the next mouse down.
        /// </summary>
        protected override void OnMapDoubleClick(EventArgs e)
        {
            this._isDoubleClick = true;
          
        }

        /// <summary>
        /// Squared pixel distance, compared against 25 so no square root is needed. A move from
        /// (10,10) to (13,14) gives 9+16=25, which is not a pan; (14,14) gives 32, which starts
        /// one.
        /// </summary>
        private int SquareDistance(int x1, int y1, int x2, int y2)
        {
            return (x1 - x2) * (x1 - x2) +
                   (y1 - y2) * (y1 - y2);
        }

        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            if (!this.IsValid || this.SketchGraphicLayer.Geometry == null)
                return;

            if (e.Button != MouseButtons.Left)
                return;

            _isMouseDown = true;
            _isDoubleClick = false;
            
            this.FeedbackCoordinate = e.MapCoordinate;
            // When panning is allowed, feedback drawing is switched off below until it is known
            // whether this press is a click or a drag.
            _drawFeedback = true;            
            if (this.AllowPanning)
            {
                if (!(this.Map as IIMap).IsInitialized  || e.Button != MouseButtons.Left)
                    return;
              
                _drawFeedback = false;
                _panInProgress = false;
                _mouseDownPt.X = e.X;
                _mouseDownPt.Y = e.Y;
                _anchor.X = e.X;
                _anchor.Y = e.Y;
            }
            this.InvalidateMap();
        }

        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!this.IsValid)
                return;
            // Once a pan has started it continues without rechecking the threshold; otherwise it
            // needs panning allowed, a held left button and a drag of more than five pixels.
            if (_panInProgress || (this.AllowPanning && _isMouseDown && e.Button == MouseButtons.Left && SquareDistance(_mouseDownPt.X, _mouseDownPt.Y, e.X, e.Y) > 25))
            {
                if (!(this.Map as IIMap).IsInitialized )
                    return;

                // Pan mode is switched on only once per drag.
                if (_panInProgress == false)
                {
                    _panInProgress = true;
                    NativeMethods.Map_SetPanMode(this.Map.NativeMapHandle, true);
                }
                // Pans by the offset since the previous move and then moves the anchor, so the
                // steps add up to the whole drag.
                NativeMethods.Map_Pan(this.Map.NativeMapHandle, e.X - _anchor.X, e.Y - _anchor.Y);
                _anchor.X = e.X;
                _anchor.Y = e.Y;
            }
            else
            {
                this.FeedbackCoordinate = e.MapCoordinate;
                _lastMousePoint.X = e.X;
                _lastMousePoint.Y = e.Y;
                this.InvalidateMap();
            }
        }

        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!this.IsValid || this.SketchGraphicLayer.Geometry == null)
                return;

            if (_isMouseDown == false || e.Button != MouseButtons.Left)
                return;

            if (_isDoubleClick)
                return;

            // A drag that panned ends pan mode and resets the feedback to the current vertex
            // without adding a vertex.
            if (_panInProgress)
            {
                if (!(this.Map as IIMap).IsInitialized)
                    return;

                _panInProgress = false;
                NativeMethods.Map_SetPanMode(this.Map.NativeMapHandle, false);

                this.FeedbackCoordinate = this.Geometry.CurrentCoordinate;
                _isMouseDown = false;
                return;
            }

            // A plain click adds the vertex at the feedback coordinate set during mouse down and
            // move.
            _drawFeedback = true;
            this.OnEnterOrClick();
            _isMouseDown = false;
        }


        protected override void OnMapPaint(MapPaintEventArgs e)
        {
            if (!(this.Map as IIMap).IsInitialized || !this.Active)
                return;

            if (_drawFeedback)
                DrawFeedback(e, true);

        }

        protected override void OnMapKeyDown(System.Windows.Forms.KeyEventArgs e)
        {
            if (!this.IsValid)
                return;

            if (this.AllowPanning)
            {
                // With panning allowed, arrow keys turn feedback drawing back on after a press
                // switched it off.
                if (e.KeyCode == Keys.Left ||
                    e.KeyCode == Keys.Right ||
                    e.KeyCode == Keys.Up ||
                    e.KeyCode == Keys.Down)
                    _drawFeedback = true;
            }

            // Enter adds a vertex only when AllowAddVertexWithRocker is set; every other key goes
            // to the base tool.
            if (e.KeyCode == Keys.Enter && AllowAddVertexWithRocker)
            {
                OnEnterOrClick();
            }
            else
                base.OnMapKeyDown(e);
        }

        private void OnEnterOrClick()
        {
            this.AddVertex();
            if (this.SketchGraphicLayer.Geometry != null && this.SketchGraphicLayer.Geometry.GeometryType == GeometryType.Point)
                this.ResetFeedbackCoordinate(); //so we don't get the initial rubber band going from the point to the cursor point
        }


        /// <summary>
        /// Returns the current vertex as the rubber band's first end. Point and multipoint sketches
        /// have none. A negative index is moved to the last vertex as a side effect: with 3
        /// vertices and index -1, the index becomes 2.
        /// </summary>
        protected override Coordinate GetFirstAnchorCoordinate()
        {               
            if (this.Geometry.GeometryType == GeometryType.Multipoint || this.Geometry.GeometryType == GeometryType.Point)
                return null;

            if (this.Geometry.CurrentPart == null || this.Geometry.CurrentPart.Count == 0)
                return null;

            if (this.Geometry.CurrentCoordinateIndex < 0)			
                this.Geometry.CurrentCoordinateIndex = this.Geometry.CurrentPart.Count - 1;

            int index = this.Geometry.CurrentCoordinateIndex;

            if (index < 0)
                return null;

            return this.Geometry.CurrentPart[index];
        }

        /// <summary>
        /// Returns the vertex after the current one as the second end. For a polygon with 4
        /// vertices and index 3, it wraps to vertex 0 to close the ring. A polyline in the same
        /// state returns null, and every other type returns null.
        /// </summary>
        protected override Coordinate GetSecondAnchorCoordinate()
        {
            if (this.Geometry.CurrentPart == null || this.Geometry.CurrentPart.Count == 0)
                return null;

            if (this.Geometry.CurrentCoordinateIndex < 0)
                return null;

            switch (this.Geometry.GeometryType)
            {
                case GeometryType.Polygon:
                    if (this.Geometry.CurrentCoordinateIndex == this.Geometry.CurrentPart.Count - 1) //need to wrap around
                        return this.Geometry.CurrentPart[0];
                    else if (this.Geometry.CurrentCoordinateIndex + 1 < this.Geometry.CurrentPart.Count)
                        return this.Geometry.CurrentPart[this.Geometry.CurrentCoordinateIndex + 1];
                    else           
                        return null;
                case GeometryType.Polyline:
                    if (this.Geometry.CurrentCoordinateIndex + 1 < this.Geometry.CurrentPart.Count)
                        return this.Geometry.CurrentPart[this.Geometry.CurrentCoordinateIndex + 1];
                    else
                        return null;                    
                default:
                    return null;
            } 
        }
    }
}
