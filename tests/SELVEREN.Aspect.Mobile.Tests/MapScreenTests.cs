using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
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
                Assert.True(projectExtent.Width < 200);

                Ui.Tap(screen.Form, "mapToolbar", 2);
                var box = new[] { map.ToMap(60, 40), map.ToMap(180, 160) };
                Ui.Drag(map, new Point(60, 40), new Point(180, 160));
                Assert.True(map.Extent.Contains(box[0]) && map.Extent.Contains(box[1]));
                Assert.True(map.Extent.Width < projectExtent.Width * 0.7);

                Ui.Tap(screen.Form, "mapToolbar", 1);
                var before = map.Extent;
                Ui.Drag(map, new Point(100, 100), new Point(110, 90), new Point(120, 80));
                Assert.Equal(before.XMin - (map.ToMap(120, 80).X - map.ToMap(100, 100).X), map.Extent.XMin, 3);
                Assert.True(map.Extent.YMin < before.YMin);

                Ui.Tap(screen.Form, "mapToolbar", 3);
                Ui.Drag(map, new Point(60, 40), new Point(180, 160));
                Assert.True(map.Extent.Width > before.Width * 1.5);

                Ui.Tap(screen.Form, "mapToolbar", 4);
                // Back on the part, as wide as the map fits the project's extent.
                Assert.Equal(X, (map.Extent.XMin + map.Extent.XMax) / 2, 3);
                Assert.Equal(Y, (map.Extent.YMin + map.Extent.YMax) / 2, 3);
                Assert.True(map.Extent.Width < 200);
            }
        }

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
                Ui.Tap(map, at.X + 3, at.Y - 2);
                var menu = screen.Form.ShownMenu;
                Assert.Equal(new[] { "Edit", "Delete", "Navigate" }, menu.MenuItems.Cast<MenuItem>().Select(item => item.Text));

                menu.MenuItems[1].PerformClick();
                Assert.Equal(new[] { "Are you sure you want to delete \"Valve 1\"?" }, screen.Form.Prompts);
                Assert.Empty(screen.Storage.GetFeatureList());
                Assert.Null(screen.Storage.GetFeature(part.Key));
            }
        }

        [Fact]
        public void LayerVisibilityOfPartsAndLabelsIsKeptWithTheProject()
        {
            using (var screen = new MapScreen())
            {
                screen.AddPart("Points", "Valve 1", X, Y);
                screen.AddPart("Hydrants", "Hydrant 1", X + 20, Y);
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
    }
}
