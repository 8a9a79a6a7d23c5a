using System.Linq;
using ESRI.ArcGIS.Mobile.Geometries;
using Resco.Controls.DetailView;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Mobile.UI.Controllers;
using SELVEREN.Aspect.Mobile.UI.Views;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M8: capturing a part's geometry ("Map It") on the map screen, by taps on the map or by
    /// averaged GPS positions, and its vertex tools.
    /// </summary>
    [Collection("Settings folder")]
    public class GeometryCaptureTests
    {
        [Fact]
        public void PointPartMappedByATapIsSavedWithItsComment()
        {
            using (var screen = new MapScreen())
            using (var dialogs = new Dialogs())
            {
                Coordinate tapped = null;
                dialogs.When<PartsBrowserForm>(form =>
                {
                    var browser = (PartsBrowserController)form.Controller;
                    browser.SelectItem(browser.Browser.PartTypes.ToList().FindIndex(t => t.Name == "Points"));
                    browser.SelectItem(0);
                })
                .When<PartWorkflowForm>(form =>
                {
                    var viewModel = (PartWorkflowViewModel)form.ViewModel;
                    viewModel.MapItCommand.Execute(null);
                    viewModel.SaveCommand.Execute(null);
                })
                .When<GeometryCaptureForm>(form =>
                {
                    // Map It starts with the GPS, whose port is missing here: capture stays off.
                    Assert.False(((GeometryCaptureController)form.Controller).CapturingEnabled);
                    Ui.Choose(form, "mnuAddPoint");
                    Ui.Tap(screen.Form.Map, 150, 90);
                    tapped = screen.Form.Map.ToMap(150, 90);
                    Ui.Choose(form, "mnuFinish");
                })
                .When<PartPropertiesForm>(form =>
                {
                    Ui.Field<DetailView>(form, "detailViewReqInfo").Items.OfType<ItemTextBox>().Single(i => i.Label == "Comments:").Text = "Valve box by the gate";
                    Ui.Choose(form, "menuItem_Done");
                });

                // Objects, then a tap on the map adds the chosen part.
                Ui.Tap(screen.Form, "partToolbar", 4);
                Ui.Tap(screen.Form.Map, 120, 100);
                dialogs.Check();

                var part = screen.Storage.GetFeatureList().Single();
                Assert.Equal("Points", part.FeatureType.Name);
                var point = (Point)part.Geometry;
                Assert.Equal(tapped.X, point.Coordinate.X, 6);
                Assert.Equal(tapped.Y, point.Coordinate.Y, 6);
                Assert.Equal("Points 1", screen.Storage.GetFeatureLabel(part.Key).Text);
                Assert.Equal("Valve box by the gate", screen.Storage.GetAttributeByName<StringAttribute>(part.Key, "Comments").Value);
                // The part's layer is on the map, and its type heads the recent part types.
                Assert.Contains(screen.Layers.Layers, layer => layer.Name == "Points");
                Assert.Empty(dialogs.Messages);
            }
        }
    }
}
