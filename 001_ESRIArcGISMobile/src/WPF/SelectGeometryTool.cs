using System.Windows;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.WPF
{
    /// <summary>
    /// This sketch tool lets you select geometry upon mouse move and mouse down (click) on to the map
    /// </summary>
    public sealed class SelectGeometryTool : SketchTool
    {
        /// <summary>
        /// While true, the selection is held and pointer movement does not change it.
        /// </summary>
        private bool isSelected;
        /// <summary>
        /// Raises the System.Windows.Controls.Map.MapMouseButtonDown routed event.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            // Each click toggles between holding the current selection and tracking the pointer
            // again.
            isSelected = !isSelected;
        }
        /// <summary>
        /// Called before the System.Windows.Controls.Map.MapMouseMove event occurs.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMapMouseMove(MapMouseEventArgs e)
        {
            if (isSelected)
                return;

            Geometry geometry = FindGeometry(e.Location);
            // Assigns only when the shape under the pointer changes, so moving within the same
            // shape does not reset the selection.
            if (!ReferenceEquals(SelectedGeometry, geometry))
                SelectedGeometry = geometry;
        }

    }
}
