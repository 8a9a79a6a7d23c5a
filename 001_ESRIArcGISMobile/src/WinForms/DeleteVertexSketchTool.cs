/*
 * Deletes one vertex of the sketch geometry: a left-button press records the map coordinate, and
 * the matching release, or Enter, removes the vertex nearest the feedback coordinate. Mouse moves
 * keep the feedback coordinate current and redraw the map. Paint draws only that feedback, with no
 * rubber-band lines, since both anchor overrides return null.
 */
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    /// <summary>
    /// Represents the delete vertex sketch tool: a tap or Enter deletes the sketch vertex nearest
    /// to the feedback coordinate, when one is within the snapping tolerance.
    /// </summary>
    public class DeleteVertexSketchTool : SketchTool
    {
        private bool _isMouseDown;

        public DeleteVertexSketchTool()
            : base(Resources.DeleteVertexSketchTool)
        {
        }

        private void DeleteVertex()
        {
            // Both indices start at -1; if either is still negative after the snap, the check
            // below returns and nothing is deleted.
            int partIndex = -1, vertexIndex = -1;
            SnapToNearestVertex(FeedbackCoordinate, ref partIndex, ref vertexIndex);
            SketchGraphicLayer.Geometry.CurrentPartIndex = partIndex;
            // Nothing is deleted when no vertex is within tolerance.
            if (partIndex < 0 || vertexIndex < 0) return;
            // DeleteCurrentCoordinate works on the current part and coordinate, so both must be
            // set first.
            SketchGraphicLayer.Geometry.CurrentCoordinateIndex = vertexIndex;
            SketchGraphicLayer.Geometry.DeleteCurrentCoordinate();
        }

        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            if (!IsValid || SketchGraphicLayer.Geometry == null) return;
            if (e.Button != MouseButtons.Left) return;
            _isMouseDown = true;
            FeedbackCoordinate = e.MapCoordinate;
        }

        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!IsValid) return;
            FeedbackCoordinate = e.MapCoordinate;
            InvalidateMap();
        }

        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!IsValid || SketchGraphicLayer.Geometry == null) return;
            // A release without a matching left-button press in this tool, such as a drag begun
            // elsewhere, deletes nothing.
            if (!_isMouseDown || e.Button != MouseButtons.Left) return;
            _isMouseDown = false;
            DeleteVertex();
        }

        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            if (!IsValid || SketchGraphicLayer.Geometry == null) return;
            // Any key other than Enter goes to the base tool's handling.
            if (e.KeyCode != Keys.Enter)
            {
                base.OnMapKeyDown(e);
                return;
            }
            DeleteVertex();
        }

        protected override void OnMapPaint(MapPaintEventArgs e)
        {
            if (!((IIMap)Map).IsInitialized || !Active) return;
            DrawFeedback(e, false);
        }

        protected override Coordinate GetFirstAnchorCoordinate()
        {
            return null;
        }

        protected override Coordinate GetSecondAnchorCoordinate()
        {
            return null;
        }
    }
}
