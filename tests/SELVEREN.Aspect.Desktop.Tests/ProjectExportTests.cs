/*
 * Creates a project in the program, fills its storage with point and polyline features, then runs
 * the export view model through its lightbox load and begin command and inspects the result. The
 * KML test parses the written file and compares each placemark's coordinates, rounded to five
 * places, with the longitudes and latitudes the Web Mercator inputs stand for. The geodatabase
 * test plants an existing geodatabase in the remembered export folder and checks the name offered
 * instead. Dispose unloads the current project after each test, because the kernel's
 * ProjectManager is shared by the whole collection.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Ninject;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D8 export: the project map's export lightbox (KML, the format the free version keeps) over
    /// the opened project (two poles and a fence), through 004's exporter.
    /// </summary>
    [Collection("Desktop program")]
    public class ProjectExportTests : IDisposable
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        /// <summary>
        /// Resolved from the program's kernel, so it is the same manager the view models read the
        /// current project from.
        /// </summary>
        private readonly ProjectManager _projects = App.Kernel.Get<ProjectManager>();

        public void Dispose()
        {
            _program.Ui(_projects.UnloadCurrentProject);
        }

        [Fact]
        public void The_opened_projects_parts_are_exported_to_kml_into_the_chosen_folder()
        {
            // Export is run under the free version.
            _program.FreeVersion();
            var list = _program.Ui(() => new ViewModelLocator().ProjectList);
            _program.ReloadProjects(list);
            var project = _program.NewProject(list, "Field K ");
            _program.Ui(list.Cleanup);

            // Opened as the project list opens it, then the lightbox the map's KML export shows (both part types visible).
            var folder = Path.Combine(DesktopProgram.Root, "kml-" + Guid.NewGuid().ToString("N").Substring(0, 6));
            // A random suffix keeps each run's folder separate, so only this export's files are
            // found.
            Directory.CreateDirectory(folder);
            _program.Ui(() =>
            {
                // Loaded with the SqlCE engine, the same way the project list opens a project.
                _projects.LoadProject(ProjectFactory.GetProject(project.ItemInfo, StorageEngine.SqlCE));
                var storage = _projects.CurrentProject.Storage;
                // One symbol is stored first, and both layers share it through its key.
                var symbol = SymbolSettings.New();
                storage.Add(symbol);
                Action<string, GeometryType, Geometry[]> add = (type, geometryType, geometries) =>
                {
                    var layer = new SpatialFeatureType(type, geometryType, Guid.NewGuid()) { SymbolSettingsKey = symbol.Key };
                    storage.Add(layer);
                    for (var i = 0; i < geometries.Length; i++)
                    {
                        var part = new SpatialFeature(layer, Key.Empty, geometries[i]);
                        storage.Add(part);
                        // Each label is the type's first letter plus a one-based index, so the
                        // poles become P1 and P2 and the fence F1, which are the placemark names
                        // checked below.
                        storage.Add(part, new FeatureLabel { Text = type[0] + (i + 1).ToString(), Color = "#000000", FontSize = 8 });
                    }
                };
                // Web Mercator metres of 1°E 1°N, 2°E 2°N and 1°W 1°S.
                add("Poles", GeometryType.Point, new Geometry[] { new Point(111319.49, 111325.14), new Point(222638.98, 222684.21) });
                // One polyline with two vertices, running from the 1°W 1°S point to the 1°E 1°N
                // point.
                add("Fences", GeometryType.Polyline, new Geometry[] { new Polyline(new CoordinateCollection { new Coordinate(-111319.49, -111325.14), new Coordinate(111319.49, 111325.14) }) });
            });
            var export = _program.Ui(() => _program.Locator.ExportProjectViewModel);
            _program.Ui(() =>
            {
                // Both layer types are passed in the first list, and the second list is left
                // empty.
                export.OnLightboxLoad(ExportProjectViewModel.GetLightboxBundle(ExportFileType.Kml, new System.Collections.Generic.List<string> { "Poles", "Fences" }, new System.Collections.Generic.List<string>()));
                export.FolderPath = folder;
                export.BeginWorkCommand.Execute(null);
            });
            // The button's label changing to Close marks the end of the export.
            _program.WaitFor(() => export.CancelCloseLabel == "Close", "the export");

            var kml = Directory.GetFiles(folder, "*.kml", SearchOption.AllDirectories);
            // On failure the export log becomes the assertion message.
            Assert.True(kml.Length == 1, export.ExportLog);
            Assert.Equal(project.ItemName + ".kml", Path.GetFileName(kml[0]));
            // Placemarks are keyed by name, and their coordinate text is split on spaces and
            // commas into numbers: a point yields longitude and latitude, and the fence yields
            // four numbers.
            var placemarks = XDocument.Load(kml[0]).Descendants().Where(e => e.Name.LocalName == "Placemark").ToDictionary(
                placemark => placemark.Elements().Single(e => e.Name.LocalName == "name").Value,
                placemark => placemark.Descendants().Single(e => e.Name.LocalName == "coordinates").Value.Split(' ', ',').Select(v => Math.Round(double.Parse(v, CultureInfo.InvariantCulture), 5)));
            Assert.Equal(new[] { "F1", "P1", "P2" }, placemarks.Keys.OrderBy(key => key));
            // 111319.49 m east and 111325.14 m north come back as 1.0 and 1.0 after rounding to
            // five places.
            Assert.Equal(new[] { 1.0, 1.0 }, placemarks["P1"]);
            Assert.Equal(new[] { 2.0, 2.0 }, placemarks["P2"]);
            Assert.Equal(new[] { -1.0, -1.0, 1.0, 1.0 }, placemarks["F1"]);
        }

        [Fact]
        public void A_gdb_export_is_offered_a_numbered_name_where_the_projects_geodatabase_already_lies()
        {
            _program.FreeVersion();
            var list = _program.Ui(() => new ViewModelLocator().ProjectList);
            _program.ReloadProjects(list);
            var project = _program.NewProject(list, "Field N ");
            _program.Ui(list.Cleanup);

            // The last export folder (the lightbox opens on it) already holds the project's geodatabase.
            var folder = Path.Combine(DesktopProgram.Root, "gdb-" + Guid.NewGuid().ToString("N").Substring(0, 6));
            // An empty folder with the geodatabase's name is enough to count as the geodatabase
            // already being there.
            Directory.CreateDirectory(Path.Combine(folder, project.ItemName + ".gdb"));
            // The application's settings are reached by reflection on its assembly; the previous
            // folder is saved here and restored in the finally block.
            var settings = (System.Configuration.SettingsBase)typeof(App).Assembly.GetType("SELVEREN.Aspect.Desktop.Properties.Settings").GetProperty("Default").GetValue(null);
            var lastFolder = settings["LastExportDirectory"];
            settings["LastExportDirectory"] = folder;
            try
            {
                _program.Ui(() => _projects.LoadProject(ProjectFactory.GetProject(project.ItemInfo, StorageEngine.SqlCE)));
                var export = _program.Ui(() => _program.Locator.ExportProjectViewModel);
                _program.Ui(() => export.OnLightboxLoad(ExportProjectViewModel.GetLightboxBundle(ExportFileType.Gdb, null, null)));

                Assert.Equal(folder, export.FolderPath);
                // Because the plain name is taken, the name offered is the project name followed
                // by " - 2".
                Assert.Equal(project.ItemName + " - 2", export.FileName);
            }
            finally
            {
                settings["LastExportDirectory"] = lastFolder;
            }
        }
    }
}
