using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.DataProducts.RasterData;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.WinForms;
using Xunit;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.Tests
{
    /// <summary>
    /// The tests that show forms run one after the other: the WinForms of Mono runs one UI thread.
    /// </summary>
    [CollectionDefinition("WinForms")]
    public class WinFormsCollection
    {
    }

    /// <summary>
    /// The WinForms map of the handheld program on a tile cache layer, driven by mouse events as
    /// the control receives them: what it shows, and how the map actions move and zoom it.
    /// </summary>
    [Collection("WinForms")]
    public class MapTests : IDisposable
    {
        /// <summary>A map whose mouse input the test sends.</summary>
        internal sealed class InputMap : WinForms.Map
        {
            public void Drag(MouseButtons button, params Point[] points)
            {
                OnMouseDown(new MouseEventArgs(button, 1, points[0].X, points[0].Y, 0));
                for (int i = 1; i < points.Length; i++)
                {
                    OnMouseMove(new MouseEventArgs(button, 0, points[i].X, points[i].Y, 0));
                }
                Point last = points[points.Length - 1];
                OnMouseUp(new MouseEventArgs(button, 1, last.X, last.Y, 0));
            }

            public void Tap(int x, int y)
            {
                Drag(MouseButtons.Left, new Point(x, y));
            }
        }

        private static readonly Color[,] TileColors = { { Color.Red, Color.Lime }, { Color.Blue, Color.Yellow } };

        private readonly string _folder = Path.Combine(Path.GetTempPath(), "MapTests-" + Guid.NewGuid().ToString("N"));
        private readonly Form _form = new Form { ClientSize = new Size(256, 256) };
        private readonly InputMap _map = new InputMap { Dock = DockStyle.Fill };

        public MapTests()
        {
            _form.Controls.Add(_map);
            _form.Show();
            TileCacheMapLayer layer = new TileCacheMapLayer(WriteTileCache(_folder));
            layer.Open();
            _map.MapLayers.Add(layer);
            Application.DoEvents();
        }

        public void Dispose()
        {
            _form.Dispose();
            try
            {
                Directory.Delete(_folder, true);
            }
            catch (IOException)
            {
            }
        }

        /// <summary>
        /// An exploded cache in UTM 32N: 512 m square from (0, 488), one level of 1 m pixels, four
        /// tiles of one color each.
        /// </summary>
        internal static string WriteTileCache(string folder)
        {
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "conf.xml"), TileCacheTests.ConfXml("esriMapCacheStorageModeExploded"));
            File.WriteAllText(Path.Combine(folder, "conf.cdi"), TileCacheTests.ConfCdi);
            for (int row = 0; row < 2; row++)
            {
                for (int column = 0; column < 2; column++)
                {
                    string rowFolder = Path.Combine(folder, "_alllayers", "L00", string.Format(CultureInfo.InvariantCulture, "R{0:x8}", row));
                    Directory.CreateDirectory(rowFolder);
                    using (Bitmap tile = new Bitmap(256, 256))
                    using (Graphics graphics = Graphics.FromImage(tile))
                    {
                        graphics.Clear(TileColors[row, column]);
                        tile.Save(Path.Combine(rowFolder, string.Format(CultureInfo.InvariantCulture, "C{0:x8}.png", column)), ImageFormat.Png);
                    }
                }
            }
            return folder;
        }

        private static void AssertEnvelope(double xMin, double yMin, double xMax, double yMax, Envelope actual)
        {
            Assert.Equal(xMin, actual.XMin, 6);
            Assert.Equal(yMin, actual.YMin, 6);
            Assert.Equal(xMax, actual.XMax, 6);
            Assert.Equal(yMax, actual.YMax, 6);
        }

        [Fact]
        public void MapShowsTheLayerAtItsInitialExtent()
        {
            Assert.True(_map.IsValid);
            AssertEnvelope(0, 488, 512, 1000, _map.Extent);
            // 2 m a pixel, 96 pixels an inch, 39.37 inches a meter.
            Assert.Equal(2 * 96 / 0.0254, _map.Scale, 3);
            Coordinate center = _map.ToMap(128, 128);
            Assert.Equal(256, center.X, 6);
            Assert.Equal(744, center.Y, 6);
            Assert.Equal(new Point(64, 192), _map.ToClient(new Coordinate(128, 616)));

            using (Bitmap image = _map.ToBitmap())
            {
                Assert.Equal(Color.Red.ToArgb(), image.GetPixel(64, 64).ToArgb());
                Assert.Equal(Color.Lime.ToArgb(), image.GetPixel(192, 64).ToArgb());
                Assert.Equal(Color.Blue.ToArgb(), image.GetPixel(64, 192).ToArgb());
                Assert.Equal(Color.Yellow.ToArgb(), image.GetPixel(192, 192).ToArgb());
            }
        }

        [Fact]
        public void MapActionsPanAndZoomAsTheMouseMoves()
        {
            _map.MapAction = new PanMapAction();
            _map.Drag(MouseButtons.Left, new Point(100, 100), new Point(110, 90), new Point(120, 80));
            // The map follows the mouse: 20 pixels right and up moves the view 40 m left and down.
            AssertEnvelope(-40, 448, 472, 960, _map.Extent);

            _map.MapAction = new ZoomInMapAction();
            _map.Drag(MouseButtons.Left, new Point(20, 20), new Point(84, 52));
            // The dragged box (64 by 32 pixels, 128 by 64 m) grown to the map's square shape.
            AssertEnvelope(0, 824, 128, 952, _map.Extent);

            _map.MapAction = new ZoomOutMapAction();
            _map.Drag(MouseButtons.Left, new Point(64, 64), new Point(192, 192));
            // The view is shrunk into the dragged box (half the map's width, in its middle): the
            // map shows twice as much around the same center.
            AssertEnvelope(-64, 760, 192, 1016, _map.Extent);
        }

        [Fact]
        public void ZoomInOutDragUpMovesEachSideIn()
        {
            _map.MapAction = new ZoomInOutMapAction();
            _map.Drag(MouseButtons.Left, new Point(128, 128), new Point(130, 64));
            // 64 pixels up on a 256 pixel map: each side of the 512 m view moves in by a quarter of it.
            AssertEnvelope(128, 616, 384, 872, _map.Extent);
        }

        [Fact]
        public void SketchToolsAddInsertAndMoveVertices()
        {
            SketchGraphicLayer sketch = new SketchGraphicLayer();
            _map.MapGraphicLayers.Add(sketch);
            sketch.Geometry = new Polyline();

            _map.MapAction = new AddVertexSketchTool();
            _map.Tap(64, 64);
            _map.Tap(192, 64);
            _map.Tap(192, 192);
            _map.MapAction = new InsertVertexSketchTool();
            _map.Tap(128, 65);
            _map.MapAction = new MoveVertexSketchTool();
            _map.Tap(191, 190);
            _map.Tap(128, 192);

            // Three clicks add three vertices; the insert snaps onto the first segment; the move
            // takes the last vertex and drops it where the second click is.
            CoordinateCollection vertices = sketch.Geometry.Parts[0];
            Assert.Equal(new[] { "128 872", "256 872", "384 872", "256 616" }, vertices.Select(c => c.X + " " + c.Y).ToArray());
        }

        [Fact]
        public void SelectionSelectsTheCacheFeaturesInTheBoxAndShowsThem()
        {
            string cacheFolder = Path.Combine(_folder, "cache");
            CacheTests.WriteCache(cacheFolder, 14);
            using (MobileCache cache = new MobileCache(cacheFolder))
            {
                cache.Open();
                FeatureSource poles = cache.FeatureSources["Poles"];
                FeatureDataTable table = poles.GetDataTable();
                CacheTests.Add(table, 100, 900, "Inside", 9);
                CacheTests.Add(table, 400, 600, "Outside", 9);
                poles.SaveEdits(table);
                _map.MapLayers.Add(new MobileCacheMapLayer(cache));
                WinForms.MapGraphicLayer selection = new WinForms.MapGraphicLayer("Selection");
                _map.MapGraphicLayers.Add(selection);

                SelectionMapAction action = new SelectionMapAction { SelectionGraphicLayer = selection };
                action.SelectionFeatureSources.Add(poles);
                _map.MapAction = action;
                // The box from (40, 960) to (200, 800) in map units.
                _map.Drag(MouseButtons.Left, new Point(20, 20), new Point(60, 60), new Point(100, 100));

                Assert.Equal(new[] { "Inside" }, action.SelectedFeatures.SelectMany(t => t.Rows.Cast<FeatureDataRow>()).Select(r => (string)r["NAME"]).ToArray());
                Assert.Single(selection.Graphics);
                using (Bitmap image = _map.ToBitmap())
                {
                    // The selected pole is drawn over the red tile where it stands.
                    Assert.NotEqual(Color.Red.ToArgb(), image.GetPixel(50, 50).ToArgb());
                    Assert.Equal(Color.Red.ToArgb(), image.GetPixel(20, 20).ToArgb());
                }
                _map.MapLayers.RemoveAt(1);
            }
        }
    }
}