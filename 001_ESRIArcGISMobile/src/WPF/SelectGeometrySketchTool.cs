using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WPF
{
    /// <summary>
    /// Represents the select geometry sketch tool.
    /// </summary>
    public sealed class SelectGeometrySketchTool : SketchTool
    {
        /// <summary>
        /// Map mouse button down event handler.
        /// </summary>
        /// <param name="e">A MapMouseEventArgs that contains the event data.</param>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            // Each click toggles between locked and hover-select modes.
            isSelected = !isSelected;
        }

        /// <summary>
        /// Map mouse move event handler.
        /// </summary>
        /// <param name="e">A MapMouseEventArgs that contains the event data.</param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            // While locked, moving the mouse keeps the selection.
            if (isSelected)
                return;
            Geometry selectedGeometry = FindGeometry(e.Location);
            // Assigns only on change, so the layer is not updated on every mouse move over the
            // same geometry; it may become null when over empty space.
            if (!ReferenceEquals(SelectedGeometry, selectedGeometry))
                SelectedGeometry = selectedGeometry;
        }

        private bool isSelected = false;
    }
}
