using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Sketch
{
    /// <summary>
    /// Represents an implementation of ISketchTool interface intended to be used
    /// to built a sketch tool used for inserting a vertex into the sketch geometry being created.
    /// </summary>
    /// <remarks>
    /// This tool is valid only when SketchGeometryType is either Polygon or Polyline.
    /// Situations that prevent this tool from being valid include:
    /// <list type="bullet">
    /// <item>SketchGeometryType property value is Point / Multipoint / GeometryBag.</item>
    /// <item>Sketch geometry is empty.</item>
    /// </list>
    /// </remarks>
    public class InsertVertexSketchTool : SketchTool
    {
        /// <summary>
        /// -1 means no part or vertex is selected.
        /// </summary>
        private int m_partIndex = -1;
        private int m_vertexIndex = -1;
        /// <summary>
        /// The tool works in two steps. The first Enter or click inserts a vertex after the nearest
        /// one and sets this flag. The second moves that vertex to the pointer and clears it.
        /// </summary>
        private bool m_dragging = false;
        /// <summary>
        /// A mouse-up is acted on only after a left mouse-down this tool accepted.
        /// </summary>
        private bool m_isMouseDown = false;

        /// <summary>
        /// ctor
        /// </summary>
        public InsertVertexSketchTool()
            : base(ESRI.ArcGIS.Mobile.Properties.Resources.InsertVertexSketchTool)
        {
        }

        private void InsertVertex()
        {
            if (m_dragging)
            {
                return;
            }

            if (null == SketchGraphicLayer.Geometry)
            {
                return;
            }

            // Called only after OnEnterOrClick has set the geometry's CurrentPartIndex and
            // CurrentCoordinateIndex.
            SketchGraphicLayer.Geometry.InsertCoordinate(FeedbackCoordinate);
        }

        private void MoveVertex()
        {
            if (false == m_dragging)
            {
                return;
            }

            if (null == SketchGraphicLayer.Geometry)
            {
                return;
            }

            SketchGraphicLayer.Geometry.MoveCurrentCoordinate(FeedbackCoordinate);
        }

        private void ResetDragging()
        {
            // Cleared first, so the drag ends even when the tool is invalid or there is no
            // geometry.
            m_dragging = false;
            if (false == IsValid)
            {
                return;
            }

            if (null == SketchGraphicLayer.Geometry)
            {
                return;
            }

            // The chained assignment sets the field and the geometry to the same -1.
            SketchGraphicLayer.Geometry.CurrentPartIndex
                = m_partIndex = -1;

            SketchGraphicLayer.Geometry.CurrentCoordinateIndex
                = m_vertexIndex = -1;
        }

        /// <summary>
        /// Gets or sets a value which specifies whether this SketchTool knows how to draw
        /// and erase its own feedback on the Map. This value is overriden to reset dragging.
        /// </summary>
        /// <value><c>true</c> if the target draws and erases the feedback; otherwise, <c>false</c>.</value>
        /// <remarks>
        /// When this value is <c>false</c>, the SketchControl will
        /// inject its own feedback onto the map after it mouse moves or the map paints.
        /// </remarks>
        protected override bool CanDrawFeedback
        {
            get
            {
                return base.CanDrawFeedback;
            }
            set
            {
                // Any drag in progress is cancelled before the base class applies the new value.
                ResetDragging();
                base.CanDrawFeedback = value;
            }
        }

        /// <summary>
        /// Processes a MapMouseDown event.
        /// </summary>
        protected override void OnMapMouseDown(MapMouseEventArgs e)
        {
            if (false == IsValid || null == SketchGraphicLayer.Geometry)
            {
                return;
            }

            if (e.Button != MouseButtons.Left)
            {
                return;
            }

            // Only the press is recorded here. The edit happens on mouse up.
            m_isMouseDown = true;

            FeedbackCoordinate = e.MapCoordinate;
        }

        /// <summary>
        /// Processes a MapMouseMove event.
        /// </summary>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (false == IsValid)
            {
                return;
            }

            FeedbackCoordinate = e.MapCoordinate;

            // The indices are locals and are discarded, so hovering leaves the stored part and
            // vertex of a drag untouched.
            int partIndex = -1;
            int vertexIndex = -1;
            SnapToNearestCoordinate(FeedbackCoordinate, ref partIndex, ref vertexIndex);

            InvalidateMap();
        }

        /// <summary>
        /// Processes a MapMouseUp event.
        /// </summary>
        protected override void OnMapMouseUp(MapMouseEventArgs e)
        {
            if (false == IsValid || null == SketchGraphicLayer.Geometry)
            {
                return;
            }

            if (!m_isMouseDown ||
                e.Button != MouseButtons.Left)
            {
                return;
            }

            OnEnterOrClick();

            // Cleared only after handling, so every edit needs a fresh left mouse-down.
            m_isMouseDown = false;
        }

        /// <summary>
        /// Processes a MapKeyDown event.
        /// </summary>
        protected override void OnMapKeyDown(KeyEventArgs e)
        {
            if (false == IsValid || null == SketchGraphicLayer.Geometry)
            {
                return;
            }

            if (e.KeyCode != Keys.Return)
            {
                // Any key other than Return falls through to the base tool.
                base.OnMapKeyDown(e);
                return;
            }

            OnEnterOrClick();
        }

        private void OnEnterOrClick()
        {
            if (!m_dragging)
            {
                // CurrentPartIndex is assigned even when nothing was found, in which case it is
                // -1.
                SnapToNearestCoordinate(FeedbackCoordinate, ref m_partIndex, ref m_vertexIndex);
                if (null != SketchGraphicLayer.Geometry)
                {
                    SketchGraphicLayer.Geometry.CurrentPartIndex = m_partIndex;
                }

                if (m_partIndex < 0 || m_vertexIndex < 0)
                {
                    return;
                }

                if (null != SketchGraphicLayer.Geometry)
                {
                    // The pre-increment updates the field too, so the new vertex goes after the
                    // snapped one: snapping to vertex 2 makes 3 current.
                    SketchGraphicLayer.Geometry.CurrentCoordinateIndex =
                        ++m_vertexIndex;
                }
                InsertVertex();

                // Dragging starts only when the snap found both a part and a vertex.
                m_dragging = true;
            }
            else
            {
                MoveVertex();

                ResetDragging();
            }
        }

        /// <summary>
        /// Paint the tool feedback.
        /// </summary>
        protected override void OnMapPaint(MapPaintEventArgs e)
        {
            // Nothing is painted before the map is initialized or while the tool is inactive.
            if (false == ((IIMap)Map).IsInitialized || !Active) return;

            DrawFeedback(e.Display,
                UseSnappingEnvironment && this.SnappingEnvironment.ShowToleranceRadius,
                m_dragging);
        }

        /// <summary>
        /// When overridden in a derived class, returns the first anchor coordinate.
        /// </summary>
        protected override Coordinate GetFirstAnchorCoordinate()
        {
            if (!m_dragging)
            {
                return null;
            }

            if (Geometry.GeometryType == GeometryType.Multipoint ||
                Geometry.GeometryType == GeometryType.Point)
            {
                return null;
            }

            if (null == Geometry.CurrentPart ||
                0 == Geometry.CurrentPart.Count)
            {
                return null;
            }

            // A negative index is replaced with the last coordinate. Note that this changes the
            // geometry itself.
            if (Geometry.CurrentCoordinateIndex < 0)
            {
                Geometry.CurrentCoordinateIndex =
                    Geometry.CurrentPart.Count - 1;
            }

            int nIndexFirstAnchor;
            // The anchor is the vertex before the current one, for example 2 when the current
            // index is 3. At index 0, and at the last vertex of a polyline, the current vertex is
            // its own anchor.
            if (0 == Geometry.CurrentCoordinateIndex)
            {
                nIndexFirstAnchor = Geometry.CurrentCoordinateIndex;
            }
            else
            {
                nIndexFirstAnchor = Geometry.CurrentCoordinateIndex - 1;
            }

            switch (Geometry.GeometryType)
            {
                case GeometryType.Polyline:
                    if (Geometry.CurrentCoordinateIndex ==
                        Geometry.CurrentPart.Count - 1)
                    {
                        nIndexFirstAnchor = Geometry.CurrentCoordinateIndex;
                    }
                    return Geometry.CurrentPart[nIndexFirstAnchor];

                case GeometryType.Polygon:
                    return Geometry.CurrentPart[nIndexFirstAnchor];

                default:
                    return null;
            }
        }

        /// <summary>
        /// When overridden in a derived class, returns the second anchor coordinate.
        /// </summary>
        protected override Coordinate GetSecondAnchorCoordinate()
        {
            if (!m_dragging)
            {
                return null;
            }

            if (null == Geometry.CurrentPart ||
                0 == Geometry.CurrentPart.Count)
            {
                return null;
            }

            switch (Geometry.GeometryType)
            {
                case GeometryType.Polyline:
                case GeometryType.Polygon:
                    // The anchor is the vertex after the current one. At the last vertex this is
                    // null, with no wrap-around even for a polygon.
                    if (Geometry.CurrentCoordinateIndex + 1 <
                        Geometry.CurrentPart.Count)
                    {
                        return Geometry.CurrentPart[
                            Geometry.CurrentCoordinateIndex + 1];
                    }
                    return null;

                default:
                    return null;
            }
        }
    }
}
