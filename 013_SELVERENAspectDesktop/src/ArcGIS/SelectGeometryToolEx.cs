/*
 * Extends the ArcGIS Mobile sketch tool so that a mouse press selects the geometry found at the
 * pressed map location. It announces the change through SelectedGeometryChanged, whose handlers
 * may veto it.
 */
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.WPF;
using System;

namespace SELVEREN.Aspect.Desktop.ArcGIS
{
    public class SelectGeometryToolEx : SketchTool
    {
        public event EventHandler<SelectedGeometryChangedEventArgs> SelectedGeometryChanged;

        protected override void OnMapMouseButtonDown(MapMouseEventArgs e)
        {
            var geometry = FindGeometry(e.Location);
            // Pressing where the current selection is found again raises no event.
            if (SelectedGeometry != geometry)
            {
                var previousValue = SelectedGeometry;
                var newValue = geometry;

                // The new selection is applied before handlers run, so they observe it as
                // SelectedGeometry; a veto then restores the previous value.
                SelectedGeometry = newValue;

                if (NotifyGeometryChanged(previousValue, newValue))
                {
                    SelectedGeometry = previousValue;
                }
            }
        }

        private bool NotifyGeometryChanged(Geometry previousSelection, Geometry newSelection)
        {
            if (this.SelectedGeometryChanged != null)
            {
                var e = new SelectedGeometryChangedEventArgs(previousSelection, newSelection);

                this.SelectedGeometryChanged(this, e);

                // The cancel selection change when result is true and the
                // EventHandler wants to cancel the selection
                return e.CancelSelectionChange;
            }

            // Without subscribers nothing can cancel, so the change stands.
            return false;
        }
    }
}
