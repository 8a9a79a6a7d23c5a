/*
 * Declares a SketchTool subclass that overrides its mouse, key and paint hooks, and event
 * arguments that carry a geometry.
 */
using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile.Sketch
{
    public class MoveVertexSketchTool : SketchTool
    {
        public MoveVertexSketchTool()
        { }

        /// <summary>
        /// This override has only a setter, so there is nothing to read back and any assigned value
        /// is discarded.
        /// </summary>
        protected override bool CanDrawFeedback { set { } }

        protected override void OnMapMouseDown(MapMouseEventArgs e) { }
        protected override void OnMapMouseMove(MapMouseEventArgs e) { }
        protected override void OnMapMouseUp(MapMouseEventArgs e) { }
        protected override void OnMapKeyDown(System.Windows.Forms.KeyEventArgs e) { }
        protected override void OnMapPaint(MapPaintEventArgs e) { }
    }

    public class SketchEventArgs : EventArgs
    {
        public Geometry Geometry { get; }
    }
}
