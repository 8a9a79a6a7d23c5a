using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using NetCF = System.Windows.Forms;
using System.Drawing;

#region MoveVertexTool
namespace ESRI.ArcGIS.Mobile.Sketch
{
    /// <summary>
    /// A sketch tool for editing vertex locations
    /// </summary>
    public class MoveVertexSketchTool : SketchTool
    {
        /// <summary> The status value returned from StatusChanged when the first vertex has been captured </summary>
        public const int VertexCaptured = 1400;
        /// <summary>
        /// Minus one means no vertex is captured. OnEnterOrClick fills these on a grab, and
        /// ResetDragging sets them back to minus one.
        /// </summary>
        private int m_partIndex = -1, m_vertexIndex = -1;
        /// <summary>
        /// m_dragging is true from a successful grab until the drop. m_isMouseDown makes a release
        /// act only after a left press that this tool saw.
        /// </summary>
        private bool m_dragging, m_isMouseDown;

        /// <summary> Constructor </summary>
        public MoveVertexSketchTool()
            : base(Properties.Resources.MoveVertexSketchTool)
        {
        }

        /// <summary>
        /// Moves the geometry's current coordinate (chosen at grab time) to the feedback spot. It
        /// does nothing unless a vertex is held.
        /// </summary>
        private void MoveVertex()
        {
            if (!m_dragging)
                return;
            if (this.SketchGraphicLayer.Geometry == null)
                return;
            this.SketchGraphicLayer.Geometry.MoveCurrentCoordinate(FeedbackCoordinate);
            OnStatusChanged(Completed);
        }

        /// <summary>
        /// Drag state and snapping are cleared even when the tool is invalid or has no geometry.
        /// The indices are cleared only when a geometry exists.
        /// </summary>
        private void ResetDragging()
        {
            m_dragging = false;
            UseSnappingEnvironment = false;
            if (!IsValid) return;
            if (this.SketchGraphicLayer.Geometry == null) return;
            // The chained assignment sets both the field and the geometry's current index to minus
            // one.
            this.SketchGraphicLayer.Geometry.CurrentPartIndex = m_partIndex = -1;
            this.SketchGraphicLayer.Geometry.CurrentCoordinateIndex = m_vertexIndex = -1;
        }

        #region overrides

        /// <summary> Called when 'CanDrawFeedback' changes </summary>
        protected override bool CanDrawFeedback
        {
            get
            {
                return base.CanDrawFeedback;
            }
            // Changing this property cancels any vertex being dragged before the base value
            // changes.
            set
            {
                // cancel
                ResetDragging();
                // set base property
                base.CanDrawFeedback = value;
            }
        }

        /// <summary>
        /// Called when the mouse button is pressed while over the Map
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            if (!IsValid || this.SketchGraphicLayer.Geometry == null)
                return;
            if (e.Button != MouseButtons.Left)
                return;
            // A press only records the spot. The grab or drop happens on release.
            m_isMouseDown = true;
            FeedbackCoordinate = e.MapCoordinate;
        }

        /// <summary>
        /// Called whenever the mouse moves while over the Map
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!IsValid)
                return;
            FeedbackCoordinate = e.MapCoordinate;
            if (!m_dragging)
            {
                // These indices are thrown away, so hovering never changes the captured part and
                // vertex.
                int partIndex = -1, vertexIndex = -1;
                SnapToNearestVertex(FeedbackCoordinate, ref partIndex, ref vertexIndex);
            }
            InvalidateMap();
        }

        /// <summary>
        /// Called whenever the mouse button is released while over the Map
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (!IsValid || this.SketchGraphicLayer.Geometry == null)
                return;
            // This ignores a release that has no left press on the map before it.
            if (!m_isMouseDown || e.Button != MouseButtons.Left)
                return;
            OnEnterOrClick();
            // The flag is cleared only after the click is handled.
            m_isMouseDown = false;
        }

        /// <summary>
        /// Shared by mouse click and Enter. The first call grabs the nearest vertex and the second
        /// drops it.
        /// </summary>
        private void OnEnterOrClick()
        {
            if (!m_dragging)
            {
                // first mouse down...grab a vertex to move
                SnapToNearestVertex(FeedbackCoordinate, ref m_partIndex, ref m_vertexIndex);
                // The current indices are written even when nothing was found, so a miss leaves
                // the geometry with no current vertex.
                if (this.SketchGraphicLayer.Geometry != null)
                {
                    this.SketchGraphicLayer.Geometry.CurrentPartIndex = m_partIndex;
                    this.SketchGraphicLayer.Geometry.CurrentCoordinateIndex = m_vertexIndex;
                }
                // With no vertex near enough, the tool stays in the grab state and raises no
                // status.
                if (m_partIndex < 0 || m_vertexIndex < 0)
                    return;
                m_dragging = true;
                // Snapping is on only while a vertex is held, so the drop spot snaps and the
                // tolerance radius can be drawn.
                UseSnappingEnvironment = true;
                OnStatusChanged(VertexCaptured);
                return;
            }
            // second mouse down...drop the vertex
            MoveVertex();
            // This runs even when MoveVertex returned early, so the tool always goes back to the
            // grab state.
            ResetDragging();
        }

        /// <summary>
        /// Called whenever a key is pressed and the Map has focus
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            if (!IsValid || this.SketchGraphicLayer.Geometry == null)
                return;
            // Keys other than Enter keep the base behaviour.
            if (e.KeyCode != Keys.Return)
            {
                base.OnMapKeyDown(e);
                return;
            }
            OnEnterOrClick();
        }

        /// <summary>
        /// Called while the Map is painting, gives the tool the chance to draw on top of the map
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapPaint(MapPaintEventArgs e)
        {
            if (!((IIMap) this.Map).IsInitialized || !Active)
                return;
            // The tolerance radius shows only while snapping is on, which means only while
            // dragging.
            DrawFeedback(e.Display,
                UseSnappingEnvironment && this.SnappingEnvironment.ShowToleranceRadius,
                m_dragging);
        }

        /// <summary>
        /// Called when rubberbanding is turned on, returns the coordinate where the first
        /// side of the rubberband should be attached. Returning null results in no rubberband
        /// </summary>
        /// <returns></returns>
        protected override Coordinate GetFirstAnchorCoordinate()
        {
            #region input validation

            // points and multipoints have no attachment points...
            if (Geometry.GeometryType == GeometryType.Multipoint || Geometry.GeometryType == GeometryType.Point)
                return null;

            // if we don't have a current geometry there's no anchor
            if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0)
                return null;
            
            // As a side effect, a missing current index is set on the geometry to the last vertex
            // of the part.
            if (Geometry.CurrentCoordinateIndex < 0)
                Geometry.CurrentCoordinateIndex = Geometry.CurrentPart.Count - 1;

            #endregion

            switch (Geometry.GeometryType)
            {
                case GeometryType.Polyline:
                    // no coordinate to rubberband if we're at the first coordinate...
                    if (Geometry.CurrentPart.Count < 2)
                        return null;
                    // The first vertex of a line has no vertex before it.
                    if (Geometry.CurrentCoordinateIndex == 0)
                        return null;
                    return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex - 1];
                case GeometryType.Polygon:
                    // no coordinate to rubberband if we're at the first coordinate...
                    if (Geometry.CurrentPart.Count < 3)
                        return null;
                    // On a polygon the first vertex anchors to the second-to-last coordinate. With
                    // five coordinates, index 0 anchors to index 3.
                    if (Geometry.CurrentCoordinateIndex == 0)
                        return Geometry.CurrentPart[Geometry.CurrentPart.Count - 2];
                    return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex - 1];
                default:
                    return null;
            }
        }

        /// <summary>
        /// Called when rubberbanding is turned on, returns the coordinate where the second
        /// side of the rubberband should be attached. Returning null results in no rubberband on that side
        /// </summary>
        /// <returns></returns>
        protected override Coordinate GetSecondAnchorCoordinate()
        {
            #region input validation

            // points and multipoints have no attachment points...
            if (Geometry.GeometryType == GeometryType.Multipoint || Geometry.GeometryType == GeometryType.Point)
                return null;

            // if we don't have a current geometry there's no anchor
            if (Geometry.CurrentPart == null || Geometry.CurrentPart.Count == 0)
                return null;

            if (Geometry.CurrentCoordinateIndex < 0)
                Geometry.CurrentCoordinateIndex = Geometry.CurrentPart.Count - 1;

            #endregion

            switch (Geometry.GeometryType)
            {
                case GeometryType.Polyline:
                    // no coordinate to rubberband if we're at the last coordinate...
                    if (Geometry.CurrentPart.Count < 2)
                        return null;
                    // The last vertex of a line has no vertex after it.
                    if (Geometry.CurrentCoordinateIndex == Geometry.CurrentPart.Count - 1)
                        return null;
                    return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
                case GeometryType.Polygon:
                    // nothing to rubberband with fewer than three coordinates...
                    if (Geometry.CurrentPart.Count < 3)
                        return null;
                    if (Geometry.CurrentCoordinateIndex == Geometry.CurrentPart.Count - 1)
                        return Geometry.CurrentPart[1];
                    return Geometry.CurrentPart[Geometry.CurrentCoordinateIndex + 1];
                default:
                    return null;
            }
        }
        #endregion
    }
}
#endregion
