/*
 * Drives the older map control over the four-tile cache that MapTests writes, sending the mouse
 * events itself, and checks built-in panning, the zoom in/out action and the delete vertex tool.
 * Each test gets a new 256 by 256 pixel form with the map docked in it and a new temporary cache
 * folder, and Dispose removes both. The class shares the "WinForms" collection with MapTests, so
 * its forms are never shown while theirs are.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.Geometries;
using Xunit;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// The older map control (the designer's and the application framework's) on the same tile
    /// cache: its built-in navigation, a map action and the delete vertex tool, from mouse input.
    /// </summary>
    [Collection("WinForms")]
    public class OlderMapTests : IDisposable
    {
        /// <summary>
        /// The subclass exists only to reach the control's protected mouse handlers; every event it
        /// sends uses the left button.
        /// </summary>
        private sealed class InputMap : Map
        {
            /// <summary>
            /// The first point is the press, each later point a move, and the last point the
            /// release, so a single point is a click. An empty array throws at points[0].
            /// </summary>
            public void Drag(params Point[] points)
            {
                OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, points[0].X, points[0].Y, 0));
                for (int i = 1; i < points.Length; i++)
                {
                    OnMouseMove(new MouseEventArgs(MouseButtons.Left, 0, points[i].X, points[i].Y, 0));
                }
                Point last = points[points.Length - 1];
                OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, last.X, last.Y, 0));
            }
        }

        private readonly string _folder = Path.Combine(Path.GetTempPath(), "OlderMapTests-" + Guid.NewGuid().ToString("N"));
        private readonly Form _form = new Form { ClientSize = new Size(256, 256) };
        private readonly InputMap _map = new InputMap { Dock = DockStyle.Fill };

        /// <summary>
        /// The form is shown before the layer is added, and DoEvents then processes the window
        /// messages this has queued before any test starts.
        /// </summary>
        public OlderMapTests()
        {
            _form.Controls.Add(_map);
            _form.Show();
            TileCacheMapLayer layer = new TileCacheMapLayer(MapTests.WriteTileCache(_folder));
            layer.Open();
            _map.MapLayers.Add(layer);
            Application.DoEvents();
        }

        public void Dispose()
        {
            // Only an IOException from the delete is ignored, leaving the folder in the temporary
            // path.
            _form.Dispose();
            try
            {
                Directory.Delete(_folder, true);
            }
            catch (IOException)
            {
            }
        }

        [Fact]
        public void OlderMapNavigatesAndDeletesSketchVertices()
        {
            Envelope start = _map.GetExtent();
            Assert.Equal(512, start.Width, 6);

            // Built-in navigation: the map follows the mouse.
            _map.UseBuiltInNavigation = true;
            // The map shows 512 m on 256 pixels, 2 m a pixel: 30 pixels right moves the view 60 m
            // left, and 10 pixels down moves it 20 m up.
            _map.Drag(new Point(100, 100), new Point(130, 110));
            Envelope panned = _map.GetExtent();
            Assert.Equal(start.XMin - 60, panned.XMin, 6);
            Assert.Equal(start.YMax + 20, panned.YMax, 6);

            // Dragging up zooms in around the center.
            _map.CurrentMapAction = new MapActions.ZoomInOutMapAction();
            // A 64 pixel drag up from the center; the test checks only that the view narrows and
            // keeps its center.
            _map.Drag(new Point(128, 128), new Point(128, 64));
            Envelope zoomed = _map.GetExtent();
            Assert.True(zoomed.Width < panned.Width);
            Assert.Equal(panned.XCenter, zoomed.XCenter, 6);
            Assert.Equal(panned.YCenter, zoomed.YCenter, 6);

            Sketch.SketchGraphicLayer sketch = new Sketch.SketchGraphicLayer();
            _map.MapGraphicLayers.Add(sketch);
            // Vertex b sits at the client center, and the tool is given a click one pixel from it,
            // so b alone must be removed.
            Coordinate a = _map.ToMap(40, 40), b = _map.ToMap(128, 128), c = _map.ToMap(200, 40);
            sketch.Geometry = new Polyline(new CoordinateCollection { a, b, c });
            _map.CurrentMapAction = new Sketch.DeleteVertexSketchTool();
            _map.Drag(new Point(129, 127));
            Assert.Equal(new[] { a, c }, sketch.Geometry.Parts[0].ToArray());
        }
    }
}
