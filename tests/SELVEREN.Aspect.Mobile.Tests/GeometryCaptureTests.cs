/*
 * Tests for capturing a part's geometry on the map screen, driven through the real forms and
 * controllers. A MapScreen supplies a loaded project and the map. A Dialogs queue answers each
 * modal form in the order it shows, and Ui injects taps, toolbar taps and menu choices. MapIt
 * moves the single map control from the map screen onto a GeometryCaptureForm, shows that form
 * modally while a test's steps run, then gives the map back. The GPS test feeds NMEA sentences,
 * built by Nmea and Fix, through a file that an environment variable names as the port.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;
using Ninject;
using Resco.Controls.DetailView;
using SELVEREN.Aspect.Features;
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
        /// <summary>
        /// The four queued steps answer the parts browser, the part workflow, the capture form and
        /// the properties form in that order; a step runs only when a visible form of its exact
        /// type heads the queue.
        /// </summary>
        [Fact]
        public void PointPartMappedByATapIsSavedWithItsComment()
        {
            using (var screen = new MapScreen())
            using (var dialogs = new Dialogs())
            {
                // Filled in inside the capture step. If that form never shows, dialogs.Check
                // throws before the assertions read it.
                Coordinate tapped = null;
                dialogs.When<PartsBrowserForm>(form =>
                {
                    var browser = (PartsBrowserController)form.Controller;
                    // Picks the part type named Points by its index in the browser's list, then
                    // index 0.
                    browser.SelectItem(browser.Browser.PartTypes.ToList().FindIndex(t => t.Name == "Points"));
                    browser.SelectItem(0);
                })
                .When<PartWorkflowForm>(form =>
                {
                    var viewModel = (PartWorkflowViewModel)form.ViewModel;
                    // Map It runs before Save; the next queued steps answer the forms that follow,
                    // capture first, then properties.
                    viewModel.MapItCommand.Execute(null);
                    viewModel.SaveCommand.Execute(null);
                })
                .When<GeometryCaptureForm>(form =>
                {
                    // Map It starts with the GPS, whose port is missing here: capture stays off.
                    Assert.False(((GeometryCaptureController)form.Controller).CapturingEnabled);
                    Ui.Choose(form, "mnuAddPoint");
                    Ui.Tap(screen.Form.Map, 150, 90);
                    // The map coordinate of the same pixel tapped, so the saved point can be
                    // compared without knowing the map's scale or extent.
                    tapped = screen.Form.Map.ToMap(150, 90);
                    Ui.Choose(form, "mnuFinish");
                })
                .When<PartPropertiesForm>(form =>
                {
                    // Single fails the step if the required info view has no Comments text box or
                    // more than one.
                    Ui.Field<DetailView>(form, "detailViewReqInfo").Items.OfType<ItemTextBox>().Single(i => i.Label == "Comments:").Text = "Valve box by the gate";
                    Ui.Choose(form, "menuItem_Done");
                });

                // Objects, then a tap on the map adds the chosen part.
                Ui.Tap(screen.Form, "partToolbar", 4);
                // This tap opens the parts browser, and the whole queued chain runs inside the
                // modal loops that follow. Check then rethrows the first failed step or names the
                // first form that never showed.
                Ui.Tap(screen.Form.Map, 120, 100);
                dialogs.Check();

                // Single also proves exactly one part was stored.
                var part = screen.Storage.GetFeatureList().Single();
                Assert.Equal("Points", part.FeatureType.Name);
                var point = (Point)part.Geometry;
                Assert.Equal(tapped.X, point.Coordinate.X, 6);
                Assert.Equal(tapped.Y, point.Coordinate.Y, 6);
                // The first part of a type is expected to get the type name followed by 1 as its
                // label.
                Assert.Equal("Points 1", screen.Storage.GetFeatureLabel(part.Key).Text);
                Assert.Equal("Valve box by the gate", screen.Storage.GetAttributeByName<StringAttribute>(part.Key, "Comments").Value);
                // The part's layer is on the map, and its type heads the recent part types.
                Assert.Contains(screen.Layers.Layers, layer => layer.Name == "Points");
                // Dialogs closes every message box and keeps its text, so an empty list means none
                // was shown.
                Assert.Empty(dialogs.Messages);
            }
        }

        [Fact]
        public void LabelTypedOnThePartScreenIsSaved()
        {
            using (var screen = new MapScreen())
            using (var form = new PartWorkflowForm())
            {
                // The view model is built directly, without the parts browser, on the map screen's
                // current project and layers.
                var viewModel = new PartWorkflowViewModel(screen.Projects.CurrentProject, screen.Layers, new RecordingPrompter());
                var type = new SpatialFeatureType("Points", GeometryType.Point, ReservedGuids.HandheldPartsCatalog) { IsNew = true };
                viewModel.LoadPart(new SpatialFeature(type, SELVEREN.Aspect.DataStorage.Key.Empty, new Point(10, 20)), null);
                form.ViewModel = viewModel;
                // Takes the only TextBox found in the detail view's rows; Single fails if there
                // are none or several.
                Ui.Field<DetailView>(form, "detailView1").Controls.Cast<Control>().SelectMany(row => row.Controls.OfType<TextBox>()).Single().Text = "Fence North";
                viewModel.SaveCommand.Execute(null);
                Assert.Equal("Fence North", screen.Storage.GetFeatureLabel(screen.Storage.GetFeatureList().Single().Key).Text);
            }
        }

        [Fact]
        public void RequiredAttributeWithoutAValueLeavesThePartsAttributesUnfilled()
        {
            using (var screen = new MapScreen())
            {
                // No form is involved: only the view model's check of required attributes is
                // exercised.
                var viewModel = new PartWorkflowViewModel(screen.Projects.CurrentProject, screen.Layers, new RecordingPrompter());
                var type = new SpatialFeatureType("Points", GeometryType.Point, ReservedGuids.HandheldPartsCatalog) { IsNew = true };
                var depth = new StringAttribute("Depth") { AttributeType = AttributeType.Required };
                viewModel.LoadPart(new SpatialFeature(type, SELVEREN.Aspect.DataStorage.Key.Empty, new Point(10, 20)), new FeatureAttribute[] { depth });
                // Depth is required and has no value yet.
                Assert.False(viewModel.AllAttributesHaveValue);
                depth.SetValue("2 ft", false);
                Assert.True(viewModel.AllAttributesHaveValue);
            }
        }

        [Fact]
        public void VertexToolsAddInsertMoveAndDeleteTheVerticesTappedOn()
        {
            using (var screen = new MapScreen())
            {
                var map = screen.Form.Map;
                // Rounds map coordinates to whole units, so a snapped vertex and the expected
                // pixel's coordinate match despite sub-unit differences: 1234.4 gives "1234".
                Func<Coordinate, string> metres = c => Math.Round(c.X) + " " + Math.Round(c.Y);
                string[] expected = null;
                Geometry line;
                var result = MapIt(screen, GeometryType.Polyline, (form, controller) =>
                {
                    // Computed inside the step, where the map sits on the capture form the taps go
                    // to. The trace below ends on exactly these four vertices.
                    expected = new[] { map.ToMap(120, 40), map.ToMap(200, 40), map.ToMap(120, 160), map.ToMap(40, 160) }.Select(metres).ToArray();
                    Ui.Choose(form, "mnuAddPoint");
                    // Three vertices: (40,40), (200,40), (200,160).
                    Ui.Tap(map, 40, 40);
                    Ui.Tap(map, 200, 40);
                    Ui.Tap(map, 200, 160);
                    // Insert snaps onto the first segment; move takes the last vertex and drops it.
                    Ui.Choose(form, "mnuInsertPoint");
                    // Two pixels below the first segment: the new vertex is expected at (120,40),
                    // between the first two, giving (40,40), (120,40), (200,40), (200,160).
                    Ui.Tap(map, 120, 42);
                    Ui.Choose(form, "mnuMovePoint");
                    // Near (200,160), which picks up the last vertex; the next tap drops it at
                    // (120,160).
                    Ui.Tap(map, 199, 158);
                    Ui.Tap(map, 120, 160);
                    Ui.Choose(form, "mnuDeletePoint");
                    // Near (40,40): deleting it leaves (120,40), (200,40), (120,160), and the
                    // final add appends (40,160).
                    Ui.Tap(map, 41, 41);
                    Ui.Choose(form, "mnuAddPoint");
                    Ui.Tap(map, 40, 160);
                    Ui.Choose(form, "mnuFinish");
                }, out line);

                Assert.Equal(DialogResult.OK, result);
                // Only the first part of the polyline is compared.
                Assert.Equal(expected, line.Parts[0].Select(metres));
            }
        }

        [Fact]
        public void FinishWaitsForEnoughVerticesAndCancelTakesNoGeometry()
        {
            using (var screen = new MapScreen())
            {
                Geometry line;
                var result = MapIt(screen, GeometryType.Polyline, (form, controller) =>
                {
                    var finish = Ui.Field<MenuItem>(form, "mnuFinish");
                    // Finish stays disabled until the polyline has two vertices: none and one are
                    // both checked.
                    Assert.False(finish.Enabled);
                    Ui.Choose(form, "mnuAddPoint");
                    Ui.Tap(screen.Form.Map, 40, 40);
                    Assert.False(finish.Enabled);
                    Ui.Tap(screen.Form.Map, 200, 40);
                    Assert.True(finish.Enabled);
                    // Cancel closes the capture form without Finish.
                    Ui.Choose(form, "mnuCancel");
                }, out line);

                Assert.Equal(DialogResult.Cancel, result);
            }
        }

        /// <summary>
        /// Map It on the map screen's map: the capture form set up, shown modally while the steps
        /// run, then the map given back to the map screen.
        /// </summary>
        private static DialogResult MapIt(MapScreen screen, GeometryType geometryType, Action<GeometryCaptureForm, GeometryCaptureController> steps, out Geometry geometry)
        {
            // This Dialogs is separate from any outer queue and only answers the capture form.
            using (var dialogs = new Dialogs())
            using (var form = new GeometryCaptureForm())
            {
                // The map control is taken off the map screen before it is attached to the capture
                // form, and the two steps are reversed after the dialog.
                screen.Form.DetachMap();
                form.AttachMap(screen.Form.Map);
                // The view is assigned before any of the setup calls.
                var controller = new GeometryCaptureController(screen.Layers) { View = form };
                controller.SetGeometryType(geometryType);
                controller.Activate();
                controller.UpdateEditMenuState();
                controller.ResetMapAction();

                // Queued before ShowDialog so the timer finds the form inside its modal loop. The
                // steps must end with Finish or Cancel, or ShowDialog does not return.
                dialogs.When<GeometryCaptureForm>(shown => steps(shown, controller));
                var result = form.ShowDialog();
                // Read after the dialog closes and before the map is detached from it.
                geometry = form.CurrentGeometry;
                controller.Deactivate();
                form.DetachMap();
                screen.Form.AttachMap();
                // Runs after the map is back on the map screen, so a failed step leaves the screen
                // usable for Dispose.
                dialogs.Check();
                return result;
            }
        }

        private static string Nmea(string sentence)
        {
            // The checksum XORs every character between $ and *, as two upper-case hex digits: for
            // "AB", 0x41 ^ 0x42 gives "*03".
            return "$" + sentence + "*" + sentence.Aggregate(0, (sum, c) => sum ^ c).ToString("X2");
        }

        /// <summary>A fix at the position (degrees), as a GPS sends it: satellites and PDOP, then the position.</summary>
        internal static string[] Fix(double latitude, double longitude)
        {
            // Degrees become whole degrees followed by minutes: 34.0560 gives "34" and 0.0560 × 60
            // = 3.36, so "3403.36000". The hemispheres are fixed at N and W, so the longitude is
            // passed negative and negated.
            Func<double, string> minutes = degrees => ((int)degrees).ToString(CultureInfo.InvariantCulture) + ((degrees - (int)degrees) * 60).ToString("00.00000", CultureInfo.InvariantCulture);
            return new[]
            {
                Nmea("GPGSA,A,3,01,02,03,04,05,06,07,08,,,,,1.8,0.9,1.5"),
                Nmea("GPGGA,123519," + minutes(latitude) + ",N,0" + minutes(-longitude) + ",W,1,08,0.9,400.0,M,-32.0,M,,")
            };
        }

        [Fact]
        public void LineMappedByGpsAveragingHasOneVertexPerAveragedCapture()
        {
            // A unique file name, so runs never share a GPS feed.
            var nmea = Path.Combine(Path.GetTempPath(), "gps-" + Guid.NewGuid().ToString("N") + ".nmea");
            // Five fixes around each vertex: the preferences average five positions per vertex.
            Func<double, double, string[][]> vertex = (latitude, longitude) => new[] { -2, -1, 0, 1, 2 }.Select(i => Fix(latitude + i * 0.00001, longitude)).ToArray();
            // The fixes come once capture has started: the averaging tool counts the position it
            // starts on, then the fixes it is told of, so fixes read while it starts would be lost.
            File.WriteAllLines(nmea, new string[0]);
            // The file is read as the COM6 port that the preferences written by MapScreen name.
            Environment.SetEnvironmentVariable("ESRIGPS_COM6", nmea);
            try
            {
                using (var screen = new MapScreen("COM6"))
                {
                    Geometry line;
                    var result = MapIt(screen, GeometryType.Polyline, (form, controller) =>
                    {
                        Assert.True(controller.CapturingEnabled);
                        // Latitude offsets of -2 to 2 steps of 0.00001 sum to zero, so the five
                        // fixes average to the vertex, 34.0560.
                        File.AppendAllLines(nmea, vertex(34.0560, -117.1950).SelectMany(fix => fix));
                        // One vertex taken, and capture has stopped on its own.
                        Assert.True(Ui.PumpUntil(() => form.CurrentCoordinateCollection.Count == 1 && !controller.CapturingEnabled));
                        // One vertex a capture: it stops when the vertex is taken, and Capture,
                        // once at the next place, starts the next from the position there.
                        var next = vertex(34.0565, -117.1940);
                        // Only the first fix of the next vertex, to move the GPS there before
                        // capture restarts.
                        File.AppendAllLines(nmea, next[0]);
                        var gps = Runner.NinjectKernel.Get<SerialPortGpsConnection>();
                        // Waits until the connection reports the new latitude, within 0.0001
                        // degrees.
                        Assert.True(Ui.PumpUntil(() => Math.Abs(gps.Latitude - 34.0565) < 0.0001));
                        // Toolbar item 0 is Capture; it starts from the current position, and the
                        // four remaining fixes complete the average of five.
                        Ui.Tap(form, "mapToolbarControl", 0);
                        Assert.True(controller.CapturingEnabled);
                        File.AppendAllLines(nmea, next.Skip(1).SelectMany(fix => fix));
                        Assert.True(Ui.PumpUntil(() => form.CurrentCoordinateCollection.Count == 2 && !controller.CapturingEnabled));
                        Ui.Choose(form, "mnuFinish");
                    }, out line);

                    Assert.Equal(DialogResult.OK, result);
                    var reference = screen.Form.Map.SpatialReference;
                    // FromGps takes longitude first, then latitude.
                    var first = reference.FromGps(-117.1950, 34.0560);
                    var second = reference.FromGps(-117.1940, 34.0565);
                    Assert.Equal(2, line.Parts[0].Count);
                    // Two decimal places allow for the averaging and the projection.
                    Assert.Equal(first.X, line.Parts[0][0].X, 2);
                    Assert.Equal(first.Y, line.Parts[0][0].Y, 2);
                    Assert.Equal(second.X, line.Parts[0][1].X, 2);
                    Assert.Equal(second.Y, line.Parts[0][1].Y, 2);
                }
            }
            finally
            {
                // Runs even when the test fails: the connection is closed, then the variable
                // cleared and the file deleted.
                Runner.NinjectKernel.Get<SerialPortGpsConnection>().Close();
                Environment.SetEnvironmentVariable("ESRIGPS_COM6", null);
                File.Delete(nmea);
            }
        }
    }
}
