/*
 * Declares a map action that handles mouse down, move and up on the map and exposes an envelope, a
 * map coordinate and a client point as read-only results.
 */
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MapActions
{
    public class DragRectangleMapAction : MapAction
    {
        public DragRectangleMapAction()
        {}
        public DragRectangleMapAction(IContainer container)
        {}
        /// <summary>
        /// These get-only auto-properties can be assigned only in a constructor, so they keep their
        /// defaults unless a constructor sets them.
        /// </summary>
        public Envelope Envelope { get; }
        public Coordinate Coordinate { get; }
        public Point Point { get; }

        protected override void OnMapMouseDown(MapMouseEventArgs e) {}
        protected override void OnMapMouseMove(MapMouseEventArgs e) {}
        protected override void OnMapMouseUp(MapMouseEventArgs e) {}

        public override void Cancel() { }
    }
}
