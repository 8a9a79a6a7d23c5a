/*
 * Drives the project map screen through the MapScreen helper, which holds a form with its map, the
 * project storage and its layer manager, and can add parts, reopen the project and add a cached
 * basemap. Ui helpers tap toolbar buttons by index, drag across the map, choose menu items and
 * pump events until a condition holds. Each test then reads back the map extent, the shown menu
 * and prompts, layer state or the rendered pixels. Every test disposes its screen with using. The
 * class shares an xunit collection, so it runs one at a time with other tests in that collection.
 */
using System;
using System.Globalization;
using System.IO;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using Ninject;
using Resco.Controls.DetailView;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Mobile.ArcGIS;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Aspect.Projects;
using Xunit;
using Point = System.Drawing.Point;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M6: the map screen of a project: its map tools, selecting a part, layer visibility and
    /// basemaps.
    /// </summary>
    [Collection("Settings folder")]
    public class MapScreenTests
    {
        // A place in Web Mercator metres (Redlands, California).
        private const double X = -13046088;
        private const double Y = 4036324;

        /// <summary>
        /// Toolbar indices as this test shows them: 2 zooms into a dragged box, 1 pans, 3 zooms out
        /// by a box, and 4 returns to the parts.
        /// </summary>
        [Fact]
        public void MapToolsPanAndZoomAndZoomToExtentShowsTheProjectsParts()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", X, Y);
                // Opening the project brings the map to its parts.
                screen.Reopen();
                var map = screen.Form.Map;
                var projectExtent = map.Extent;
                Assert.True(projectExtent.Contains(new Coordinate(X, Y)));
                // With one point part the opening extent must still be narrow, under 200 metres.
                Assert.True(projectExtent.Width < 200);

                Ui.Tap(screen.Form, "mapToolbar", 2);
                // The box corners are turned into map coordinates before the drag, because after
                // zooming ToMap would work on the new extent and give other points.
                var box = new[] { map.ToMap(60, 40), map.ToMap(180, 160) };
                Ui.Drag(map, new Point(60, 40), new Point(180, 160));
                Assert.True(map.Extent.Contains(box[0]) && map.Extent.Contains(box[1]));
                // The new extent must hold both corners yet be under 70 percent of the earlier
                // width, so the 120 by 120 pixel box narrows the view rather than only recentring
                // it.
                Assert.True(map.Extent.Width < projectExtent.Width * 0.7);

                Ui.Tap(screen.Form, "mapToolbar", 1);
                var before = map.Extent;
                // The drag ends 20 pixels right of and 20 pixels above its start, so the view
                // moves the other way: XMin falls and, as the content is dragged upward, YMin
                // falls too.
                Ui.Drag(map, new Point(100, 100), new Point(110, 90), new Point(120, 80));
                // ToMap is read after the pan, but the gap between two client points depends only
                // on scale, which panning leaves alone, so the expected shift is still 20 pixels
                // in map units, checked to three decimals.
                Assert.Equal(before.XMin - (map.ToMap(120, 80).X - map.ToMap(100, 100).X), map.Extent.XMin, 3);
                Assert.True(map.Extent.YMin < before.YMin);

                Ui.Tap(screen.Form, "mapToolbar", 3);
                // With the zoom-out tool the same box widens the view; the result must be more
                // than 1.5 times the width before the pan, which the pan did not change.
                Ui.Drag(map, new Point(60, 40), new Point(180, 160));
                Assert.True(map.Extent.Width > before.Width * 1.5);

                // Index 4 acts on the tap alone, with no drag; the checks below compare with the
                // part's coordinates, not with projectExtent.
                Ui.Tap(screen.Form, "mapToolbar", 4);
                // Back on the part, as wide as the map fits the project's extent.
                Assert.Equal(X, (map.Extent.XMin + map.Extent.XMax) / 2, 3);
                Assert.Equal(Y, (map.Extent.YMin + map.Extent.YMax) / 2, 3);
                Assert.True(map.Extent.Width < 200);
            }
        }

        /// <summary>
        /// Index 0 of the toolbar is the select tool, which opens a part's menu on a tap near it;
        /// Delete then asks through the form's prompts before the part leaves storage.
        /// </summary>
        [Fact]
        public void TapOnAPartInSelectModeOffersItsMenuAndDeleteRemovesIt()
        {
            using (var screen = new MapScreen())
            {
                var part = screen.AddPart("Points", "Valve 1", X, Y);
                screen.Reopen();
                var map = screen.Form.Map;
                Ui.Tap(screen.Form, "mapToolbar", 0);

                // A tap far from the part selects nothing.
                Ui.Tap(map, 5, 5);
                Assert.Null(screen.Form.ShownMenu);

                var at = map.ToClient(new Coordinate(X, Y));
                // The tap lands 3 pixels right of and 2 above the point, so a tap a few pixels off
                // still selects the part.
                Ui.Tap(map, at.X + 3, at.Y - 2);
                var menu = screen.Form.ShownMenu;
                Assert.Equal(new[] { "Edit", "Delete", "Navigate" }, menu.MenuItems.Cast<MenuItem>().Select(item => item.Text));

                // Item 1 is Delete in the order just checked; the form records the prompt text,
                // and the asserts after it show the deletion went ahead.
                menu.MenuItems[1].PerformClick();
                Assert.Equal(new[] { "Are you sure you want to delete \"Valve 1\"?" }, screen.Form.Prompts);
                Assert.Empty(screen.Storage.GetFeatureList());
                // Both the feature list and a lookup by the part's key come back empty, so the
                // delete reaches storage and not only the map.
                Assert.Null(screen.Storage.GetFeature(part.Key));
            }
        }

        /// <summary>
        /// Two diagonal lines share a centre, one reaching 100 metres each way and one 10; after
        /// the long one is deleted, the layer's full extent must shrink to the short line's box.
        /// </summary>
        [Fact]
        public void DeletingALineAcrossTheOthersLeavesTheLayerExtentOnThem()
        {
            using (var screen = new MapScreen())
            {
                var type = new SpatialFeatureType("Fences", GeometryType.Polyline, ReservedGuids.HandheldPartsCatalog) { IsNew = true };
                Func<double, SpatialFeature> addLine = size =>
                {
                    var line = new SpatialFeature(type, Key.Empty, new Polyline(new CoordinateCollection { new Coordinate(X - size, Y - size), new Coordinate(X + size, Y + size) }));
                    line.Save(screen.Storage);
                    return line;
                };
                var longLine = addLine(100);
                addLine(10);
                // Reopen comes after both lines are saved, so the Fences layer is built from the
                // stored lines.
                screen.Reopen();

                longLine.Delete(screen.Storage);
                var extent = screen.Layers.Layers.Single(layer => layer.Name == "Fences").FullExtent;
                // With size 10 the remaining line runs from (X-10, Y-10) to (X+10, Y+10), and
                // those four values are expected exactly as XMin, YMin, XMax and YMax.
                Assert.Equal(new[] { X - 10, Y - 10, X + 10, Y + 10 }, new[] { extent.XMin, extent.YMin, extent.XMax, extent.YMax });
            }
        }

        /// <summary>
        /// A fresh point layer with labels on is drawn by itself, so only its marker and label
        /// reach the pixels checked.
        /// </summary>
        [Fact]
        public void PointLabelIsWrittenToTheRightOfItsMarker()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", X, Y);
                screen.Reopen();
                // The layer made on reopening is hidden, so only the layer added below draws the
                // part.
                screen.Layers.Layers.Single().Visible = false;
                var layer = new PointFeatureLayer(new LayerKey("Points", ReservedGuids.HandheldPartsCatalog), screen.Storage, Color.Blue, 10, ESRI.ArcGIS.Mobile.FeatureCaching.SimpleMarkerStyle.Circle, new Font(FontFamily.GenericSansSerif, 10));
                layer.ShowLabels = true;
                screen.Form.Map.MapLayers.Add(layer);
                // DoEvents lets the map handle pending paint work before the bitmap is taken.
                Application.DoEvents();
                using (var image = screen.Form.Map.ToBitmap())
                {
                    // Text is dark beside the blue marker: none on its left, some on its right.
                    var at = screen.Form.Map.ToClient(new Coordinate(X, Y));
                    // Thirty rows around the marker: y runs from at.Y-15 to at.Y+14.
                    var rows = Enumerable.Range(at.Y - 15, 30);
                    // Brightness under 0.3 counts as dark. Blue has brightness (1+0)/2 = 0.5, so
                    // the marker itself never counts.
                    Func<int, int, bool> dark = (x, y) => image.GetPixel(x, y).GetBrightness() < 0.3;
                    // The left band runs from column 0 to at.X-7 and stops 6 pixels short of the
                    // marker's centre; the right band covers 60 columns from at.X+6.
                    Assert.DoesNotContain(rows, y => Enumerable.Range(0, at.X - 6).Any(x => dark(x, y)));
                    Assert.Contains(rows, y => Enumerable.Range(at.X + 6, 60).Any(x => dark(x, y)));
                }
            }
        }

        /// <summary>
        /// Changes go through the layer visibility view model and its save command, and reopening
        /// the project must load them again from storage.
        /// </summary>
        [Fact]
        public void LayerVisibilityOfPartsAndLabelsIsKeptWithTheProject()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", X, Y);
                screen.AddPart("Hydrants", "Hydrant 1", X + 20, Y);
                // Each change builds a fresh view model from the current layers and storage,
                // attaches a view, applies the change and runs the save command while the view
                // still exists.
                Action<Action<LayerVisibilityViewModel>> changeAndSave = change =>
                {
                    var viewModel = new LayerVisibilityViewModel(screen.Layers, screen.Storage);
                    using (new LayerVisibilityView { ViewModel = viewModel })
                    {
                        change(viewModel);
                        viewModel.SaveLayerVisiblityCommand.Execute(null);
                    }
                };

                changeAndSave(viewModel => viewModel.ObjectLayers.Single(layer => layer.Name == "Points").Visible = false);
                // The second change starts from what the first saved, so Points stays hidden while
                // labels go off for all layers; Hydrants is the layer checked for labels.
                changeAndSave(viewModel => viewModel.AllLabelsVisible = false);
                screen.Reopen();
                Assert.False(screen.Layers.Layers.Single(layer => layer.Name == "Points").Visible);
                Assert.False(screen.Layers.Layers.Single(layer => layer.Name == "Hydrants").ShowLabels);

                // Shown again: the next opening shows it.
                changeAndSave(viewModel => viewModel.AllLayersVisible = true);
                screen.Reopen();
                Assert.True(screen.Layers.Layers.Single(layer => layer.Name == "Points").Visible);
            }
        }

        /// <summary>
        /// The helper's cached basemap becomes the first basemap layer, is among the map's layers,
        /// and the view holds the point (128, 872). Hiding it through the view model hides the
        /// layer at once, before any save.
        /// </summary>
        [Fact]
        public void CachedTileBasemapInTheProjectIsShownAndCanBeHidden()
        {
            using (var screen = new MapScreen())
            {
                Assert.True(screen.AddCachedBasemap());
                var map = screen.Form.Map;
                var layer = screen.Layers.BasemapLayers[0];
                Assert.Equal("Cached Basemap", layer.Name);
                Assert.Contains(layer, map.MapLayers.Cast<object>());
                Assert.True(map.Extent.Contains(new Coordinate(128, 872)));

                var viewModel = new LayerVisibilityViewModel(screen.Layers, screen.Storage);
                using (new LayerVisibilityView { ViewModel = viewModel })
                {
                    // Visible on the view model's row reaches the layer directly; the asserts that
                    // follow need no save.
                    viewModel.BasemapLayers.Single().Visible = false;
                    Assert.False(layer.Visible);
                    viewModel.BasemapLayers.Single().Visible = true;
                    Assert.True(layer.Visible);
                    viewModel.SaveLayerVisiblityCommand.Execute(null);
                }
                // The bitmap is taken after the save and DoEvents, so the red pixel shows the
                // basemap drawn again once made visible.
                Application.DoEvents();
                using (var image = map.ToBitmap())
                {
                    var at = map.ToClient(new Coordinate(128, 872));
                    Assert.Equal(Color.Red.ToArgb(), image.GetPixel(at.X, at.Y).ToArgb());
                }
            }
        }

        /// <summary>
        /// The part sits on the point where the basemap draws red, so any other colour there means
        /// the part layer draws over the basemap.
        /// </summary>
        [Fact]
        public void APartShowsAboveTheCachedBasemap()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", 128, 872);
                // The basemap is added after the part, so the check shows that a basemap added
                // later still ends up below parts already on the map.
                Assert.True(screen.AddCachedBasemap());
                Application.DoEvents();
                using (var image = screen.Form.Map.ToBitmap())
                {
                    var at = screen.Form.Map.ToClient(new Coordinate(128, 872));
                    Assert.NotEqual(Color.Red.ToArgb(), image.GetPixel(at.X, at.Y).ToArgb());
                }
            }
        }

        /// <summary>
        /// Three boxes show: visibility and labels for Points, then the basemap's visibility.
        /// Setting them changes the part layer at once.
        /// </summary>
        [Fact]
        public void LayerScreenWithABasemapShowsThePartLayersStateAndSwitchesIt()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", X, Y);
                Assert.True(screen.AddCachedBasemap());
                var layer = screen.Layers.Layers.Single();
                using (var view = new LayerVisibilityView { ViewModel = new LayerVisibilityViewModel(screen.Layers, screen.Storage) })
                {
                    view.Show();
                    // Shown: the part layer's visibility and labels boxes, then the basemap's.
                    var boxes = Ui.Field<DetailView>(view, "detailViewMapLayers").Controls.Cast<Control>().SelectMany(row => row.Controls.OfType<CheckBox>()).ToList();
                    Assert.Equal(new[] { true, true, true }, boxes.Select(box => box.Checked));
                    // One tap each, as a click sets the box (Mono's Checked setter raises no CheckStateChanged).
                    boxes[1].CheckState = CheckState.Unchecked;
                    Assert.False(layer.ShowLabels);
                    boxes[1].CheckState = CheckState.Checked;
                    Assert.True(layer.ShowLabels);
                    boxes[0].CheckState = CheckState.Unchecked;
                    Assert.False(layer.Visible);
                }
            }
        }

        /// <summary>
        /// ResetBindings on the part layer list rebuilds its rows; if the count stays at three
        /// boxes, the old rows were replaced, not added to.
        /// </summary>
        [Fact]
        public void LayerScreenBuildsThePartLayerRowsAgainInPlaceOfTheOldOnes()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", X, Y);
                Assert.True(screen.AddCachedBasemap());
                var viewModel = new LayerVisibilityViewModel(screen.Layers, screen.Storage);
                using (var view = new LayerVisibilityView { ViewModel = viewModel })
                {
                    view.Show();
                    viewModel.ObjectLayers.ResetBindings();
                    // Still the part layer's two boxes, then the basemap's.
                    var detailView = Ui.Field<DetailView>(view, "detailViewMapLayers");
                    // Item names join the layer name with _Visibility and _Labels.
                    Assert.Equal(new[] { "Points_Visibility", "Points_Labels" }, detailView.Items.OfType<ItemCheckBox>().Take(2).Select(item => item.Name));
                    Assert.Equal(3, detailView.Controls.Cast<Control>().SelectMany(row => row.Controls.OfType<CheckBox>()).Count());
                }
            }
        }

        /// <summary>
        /// The GPS connection on COM6 reads its sentences from a temporary NMEA file named by the
        /// ESRIGPS_COM6 variable. The test appends a second fix to that file and expects the
        /// distance box to show feet.
        /// </summary>
        [Fact]
        public void NavigateToAPartShowsTheDistanceFromTheGpsPosition()
        {
            var nmea = Path.Combine(Path.GetTempPath(), "gps-" + Guid.NewGuid().ToString("N") + ".nmea");
            File.WriteAllLines(nmea, GeometryCaptureTests.Fix(34.0565, -117.1950));
            Environment.SetEnvironmentVariable("ESRIGPS_COM6", nmea);
            try
            {
                using (var screen = new MapScreen("COM6"))
                {
                    // The part is placed 0.0005 degrees of latitude south of the first fix;
                    // FromGps takes longitude, then latitude.
                    var part = screen.Form.Map.SpatialReference.FromGps(-117.1950, 34.0560);
                    screen.AddPart("Points", "Valve 1", part.X, part.Y);
                    screen.Reopen();
                    var map = screen.Form.Map;
                    // The GPS is turned on from the menu and has its fix.
                    Ui.Choose(screen.Form, "toggleGps");
                    var gps = Runner.NinjectKernel.Get<SerialPortGpsConnection>();
                    // PumpUntil processes events until the condition holds. Its result is
                    // asserted, so a connection that never reports 34.0565 fails here rather than
                    // later.
                    Assert.True(Ui.PumpUntil(() => Math.Abs(gps.Latitude - 34.0565) < 0.00001));
                    Ui.Tap(screen.Form, "mapToolbar", 0);
                    var at = map.ToClient(part);
                    Ui.Tap(map, at.X, at.Y);

                    // MenuItems[2] is Navigate, the third entry in the part menu.
                    screen.Form.ShownMenu.MenuItems[2].PerformClick();

                    // Each new position the GPS sends shows the distance: here 0.001 degrees of
                    // latitude (about 111 metres) north of the part.
                    File.AppendAllLines(nmea, GeometryCaptureTests.Fix(34.0570, -117.1950).Skip(1));
                    var distance = Ui.Field<TextBox>(screen.Form, "textBoxDistance");
                    Assert.True(Ui.PumpUntil(() => distance.Text.EndsWith(" feet")));
                    // Only the text before the first space is parsed, in the current culture.
                    var feet = double.Parse(distance.Text.Split(' ')[0], CultureInfo.CurrentCulture);
                    // The new fix is 0.001 degrees of latitude north of the part, about 111 metres
                    // or about 364 feet, so the range is 360 to 368.
                    Assert.InRange(feet, 360, 368);
                }
            }
            finally
            {
                // Cleanup closes the connection from the kernel, clears the variable and deletes
                // the file even when an assert fails, so later tests do not find them.
                Runner.NinjectKernel.Get<SerialPortGpsConnection>().Close();
                Environment.SetEnvironmentVariable("ESRIGPS_COM6", null);
                File.Delete(nmea);
            }
        }
    }
}
