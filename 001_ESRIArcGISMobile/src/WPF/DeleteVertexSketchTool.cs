using System;
using System.Windows.Input;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WPF
{
    /// <summary>
    /// Represents the delete vertex sketch tool.
    /// </summary>
    public class DeleteVertexSketchTool : SketchTool
    {
        /// <summary>
        /// -1 until GetNearestVertex has run; it is shared between mouse move and button down.
        /// </summary>
        private int _currentCoordinateIndex = -1;

        /// <summary>
        /// MapMouseButtonDown event handler.
        /// </summary>
        /// <param name="e">A <see cref="MouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            if (!IsActivated)
                return;
            if (SelectedGeometry == null)
                return;
            Coordinate nearestPoint = new Coordinate();
            int partIndex = -1;
            // The start value is passed by ref; the inline comment warns that 0 breaks the first
            // point.
            double distance = Double.MinValue; //distance= 0 will cause the problem for the first point.
            SelectedGeometry.GetNearestVertex(e.MapCoordinate, nearestPoint, ref partIndex, ref _currentCoordinateIndex, ref distance);
            SelectedGeometry.CurrentPartIndex = partIndex;
            // Deletes only when the nearest vertex is within Tolerance; otherwise the click only
            // changes the current part.
            if (distance <= Tolerance)
            {
                SelectedGeometry.CurrentCoordinateIndex = _currentCoordinateIndex;
                SelectedGeometry.DeleteCurrentCoordinate();
            }
        }

        /// <summary>
        /// MapMouseMove event handler when user moves the mouse.
        /// </summary>
        /// <param name="e">A <see cref="MouseEventArgs"/> that contains the event data.</param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (!IsActivated)
                return;
            if (SelectedGeometry == null)
                return;
            Coordinate nearestPoint = new Coordinate();
            int partIndex = -1;
            double distance = Double.MinValue; //distance= 0 will cause the problem for the first point.
            SelectedGeometry.GetNearestVertex(e.MapCoordinate, nearestPoint, ref partIndex, ref _currentCoordinateIndex, ref distance);
            SelectedGeometry.CurrentPartIndex = partIndex;
            // The count check keeps the index inside the current part before it is assigned.
            if (distance <= Tolerance && SelectedGeometry.CurrentPart.Count > _currentCoordinateIndex)
                SelectedGeometry.CurrentCoordinateIndex = _currentCoordinateIndex;
        }
    }
}
