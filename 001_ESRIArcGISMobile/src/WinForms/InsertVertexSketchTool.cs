/*
 * Inserts a new vertex into the current part of a polyline or polygon sketch and then drags it to
 * a new location, using a two-step cycle. The first click or Enter snaps the feedback position to
 * a nearby vertex, or failing that to a nearby segment, inserts a coordinate there and turns on
 * dragging. The second click or Enter moves that coordinate to the feedback position and clears
 * the current part and vertex. While dragging, the anchor methods supply the neighbouring
 * vertices, so the base class draws rubber-band lines from them to the cursor.
 */
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    /// <summary>
    /// The part and vertex fields hold the snap result between the two steps. The mouse-down flag
    /// stops a mouse-up from acting without a matching left mouse-down.
    /// </summary>
    public class InsertVertexSketchTool : SketchTool
    {
        public InsertVertexSketchTool()
            : base(Resources.InsertVertexSketchTool)
        {
        }

        private bool _dragging;
        private bool _isMouseDown;

        private int _partIndex = -1;
        private int _vertexIndex = -1;

        private void InsertVertex()
        {
            if (_dragging) return;
            if (SketchGraphicLayer.Geometry == null) return;
            GeometryType geometryType = SketchGraphicLayer.Geometry.GeometryType;
            int currentVertexIndex = SketchGraphicLayer.Geometry.CurrentCoordinateIndex;
            // The coordinate is appended instead of inserted when the current vertex is the last
            // one of a polyline part, or the second-to-last one of a polygon part. For example,
            // with a four-coordinate polyline and current index 3, the coordinate is added; with
            // current index 1, the index becomes 2 and the coordinate is inserted at 2.
            if ((geometryType == GeometryType.Polygon && currentVertexIndex == SketchGraphicLayer.Geometry.CurrentPart.Count - 2)
                || (geometryType == GeometryType.Polyline && currentVertexIndex == SketchGraphicLayer.Geometry.CurrentPart.Count - 1))
            {
                SketchGraphicLayer.Geometry.AddCoordinate(FeedbackCoordinate);
            }
            else
            {
                // insert at next vertex position, will become current coordinate
                SketchGraphicLayer.Geometry.CurrentCoordinateIndex += 1;
                SketchGraphicLayer.Geometry.InsertCoordinate(FeedbackCoordinate);
            }
        }

        private void MoveVertex()
        {
            if (!_dragging) return;
            if (SketchGraphicLayer.Geometry == null) return;
            SketchGraphicLayer.Geometry.MoveCurrentCoordinate(FeedbackCoordinate);
        }

        private void ResetDragging()
        {
            _dragging = false;

            // Dragging is cleared before these checks, so even an invalid tool starts the next
            // click as a fresh insert.
            if (!IsValid) return;
            if (SketchGraphicLayer.Geometry == null) return;
            // Each chained assignment clears both the stored index and the geometry's current
            // index.
            SketchGraphicLayer.Geometry.CurrentPartIndex = _partIndex = -1;
            SketchGraphicLayer.Geometry.CurrentCoordinateIndex = _vertexIndex = -1;
        }

        protected override bool CanDrawFeedback
        {
            get
            {
                return base.CanDrawFeedback;
            }
            set
            {
                // Any change to feedback availability, such as activating the tool or changing the
                // map, abandons an unfinished drag.
                ResetDragging();
                base.CanDrawFeedback = value;
            }
        }

        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            if (!IsValid || SketchGraphicLayer.Geometry == null) return;
            if (e.Button != System.Windows.Forms.MouseButtons.Left) return;
            _isMouseDown = true;
            // Mouse-down only records the position; the insert or move happens on mouse-up.
            FeedbackCoordinate = e.MapCoordinate;
        }

        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!IsValid) return;
            FeedbackCoordinate = e.MapCoordinate;
            int partIndex = -1, vertexIndex = -1;
            // The returned indices are thrown away. The call is made only so that the feedback
            // coordinate is pulled onto the sketch when it lies within tolerance.
            SnapToNearestCoordinate(FeedbackCoordinate, ref partIndex, ref vertexIndex);
            InvalidateMap();
        }

        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!IsValid || SketchGraphicLayer.Geometry == null) return;
            if (!_isMouseDown || e.Button != System.Windows.Forms.MouseButtons.Left) return;
            OnEnterOrClick();

            _isMouseDown = false; // reset so we don't accept another click until mouse down
        }

        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            if (!IsValid || SketchGraphicLayer.Geometry == null) { return; }

            if (e.KeyCode != Keys.Enter)
            {
                // Keys other than Enter go to the base handler, which moves the feedback position
                // with the arrow keys.
                base.OnMapKeyDown(e);
                return;
            }
            OnEnterOrClick();
        }

        private void OnEnterOrClick()
        {
            if (!_dragging)
            {
                // Snapping to a vertex is tried first. If no vertex is within tolerance, the
                // nearest segment is used, and its segment index serves as the vertex that the new
                // coordinate follows.
                SnapToNearestVertex(FeedbackCoordinate, ref _partIndex, ref _vertexIndex);
                if (_partIndex < 0 || _vertexIndex < 0)
                {
                    SnapToNearestCoordinate(FeedbackCoordinate, ref _partIndex, ref _vertexIndex);
                }
                if (SketchGraphicLayer.Geometry != null)
                {
                    // The part index is written even when it is -1, before the early return below.
                    SketchGraphicLayer.Geometry.CurrentPartIndex = _partIndex;
                }
                if (_partIndex < 0 || _vertexIndex < 0) return;
                // current coordinate trigger redraw
                if (SketchGraphicLayer.Geometry != null)
                {
                    SketchGraphicLayer.Geometry.CurrentCoordinateIndex = _vertexIndex;
                }
                // insert a vertex just after the snapped vertex and start dragging
                InsertVertex();
                _dragging = true;
            }
            else
            {
                MoveVertex();
                ResetDragging();
            }
        }

        protected override void OnMapPaint(MapPaintEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || !Active) return;

            DrawFeedback(e, _dragging);
        }

        protected override Coordinate GetFirstAnchorCoordinate()
        {
            if (!_dragging) return null;
            if (Geometry.GeometryType == GeometryType.Multipoint || Geometry.GeometryType == GeometryType.Point) return null;
            if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0) return null;
            // With no current coordinate, the last coordinate of the part becomes current.
            if (Geometry.CurrentCoordinateIndex < 0) Geometry.CurrentCoordinateIndex = Geometry.CurrentPart.Count - 1;

            // The anchor is normally the previous coordinate; for index 0 it is that coordinate
            // itself. For example, current index 2 gives an anchor at index 1.
            int index = Geometry.CurrentCoordinateIndex == 0 ? Geometry.CurrentCoordinateIndex : Geometry.CurrentCoordinateIndex - 1;

            switch (Geometry.GeometryType)
            {
                case (GeometryType.Polyline):
                case (GeometryType.Polygon):
                    {
                        // if (second) coordinate to draw with is last coordinate
                        if (Geometry.GeometryType == GeometryType.Polyline
                            && Geometry.CurrentCoordinateIndex == Geometry.CurrentPart.Count - 1)
                        {   // then return first coordinate
                            // For the last coordinate of a polyline, the anchor is that coordinate
                            // itself rather than the one before it.
                            index = Geometry.CurrentCoordinateIndex;
                        }
                        return Geometry.CurrentPart[index];
                    }

                default:
                    return null;
            }
        }

        protected override Coordinate GetSecondAnchorCoordinate()
        {
            if (!_dragging) return null;
            if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0) return null;

            switch (Geometry.GeometryType)
            {
                case (GeometryType.Polyline):
                case (GeometryType.Polygon):
                    {
                        // At the end of the part there is no next coordinate, so null is returned
                        // and only one feedback line is drawn.
                        if (Geometry.CurrentCoordinateIndex + 1 < Geometry.CurrentPart.Count)
                        {
                            return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
                        }
                        return null;
                    }
                default:
                    return null;
            }
        }
    }
}
