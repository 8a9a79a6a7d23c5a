using System;
using System.IO;
using System.Linq;
using System.Windows.Threading;
using System.Xml.Linq;
using ArcGISServer;
using LicenseServer;
using Ninject;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using DevExpress.XtraReports.UI;
using GdbExporter = SELVEREN.Aspect.GdbExporterApp.GdbExporter;
using ListSerializer = SELVEREN.Aspect.GdbExporterApp.ListSerializer;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D8 exports beyond the free version's KML, under the 15-day demo. To a file geodatabase: the project map writes the visible
    /// part types and coverages to the temp folder and starts 004's GdbExporter.exe (beside the
    /// program, as built) with the project's name, id and folder, waiting for it to end. The
    /// exporter's own window can't run here (its Main calls Application.Run, which the test run's
    /// stand-in of WPF lacks, so the process ends at once); what it does is in GdbExporter.Tests.
    /// To CSV: the map's export lightbox writes one row a part.
    /// To a shapefile: the same lightbox writes the part type's .shp, .dbf and their zip. On the same
    /// demo map, a layer's filter, the part totals once a layer is taken off, the undo/redo of a
    /// deleted part, the report, a basemap downloaded from the map server's stand-in (behind the
    /// licence gate, which lets no DEMO download) and the commands of the basemap lightbox;
    /// past the demo's expiry, no basemap download.
    /// </summary>
    [Collection("Desktop program")]
    public class DemoExportTests
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;

        /// <summary>
        /// Under the 15-day demo, a new project holding a part type ("Poles") and one pole (owned by "City"), opened
        /// from the project list: once its map window is shown (its own Loaded handler has laid out
        /// the map's layers) and its map zoomed, the action runs on it, the window open meanwhile.
        /// </summary>
        private void InTheDemoProjectMap(Action<ManageProjectViewModel> action)
        {
            _program.Unlicensed();
            using (new RefusingLicenseServer("http://localhost:8642/"))
            {
                var activation = _program.Ui(() => new ViewModelLocator().Activation);
                _program.Ui(() =>
                {
                    activation.SerialNumber = "DEMO";
                    activation.GoNextCommand.Execute(null);
                });
            }
            _program.TakeNavigations();

            var list = _program.Ui(() => new ViewModelLocator().ProjectList);
            _program.ReloadProjects(list);
            var project = _program.NewProject(list, "Field G ");
            // A part type and a part in the project (as a part of a catalog type added on the map brings them).
            var projects = App.Kernel.Get<ProjectManager>();
            _program.Ui(() =>
            {
                projects.LoadProject(ProjectFactory.GetProject(project.ItemInfo, StorageEngine.SqlCE));
                var storage = projects.CurrentProject.Storage;
                var symbol = SymbolSettings.New();
                storage.Add(symbol);
                var poles = new SpatialFeatureType("Poles", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, Guid.NewGuid()) { SymbolSettingsKey = symbol.Key };
                storage.Add(poles);
                var pole = new SpatialFeature(poles, SELVEREN.Aspect.DataStorage.Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(-9016878, 5169235));
                storage.Add(pole);
                storage.Add(pole, new StringAttribute("Owner", "City"));
                projects.UnloadCurrentProject();
            });

            var armed = true;
            Exception failure = null;
            System.Windows.EventManager.RegisterClassHandler(typeof(ProjectViewWindow), System.Windows.FrameworkElement.LoadedEvent, new System.Windows.RoutedEventHandler((sender, e) =>
            {
                if (!armed)
                    return;
                armed = false;
                var window = (ProjectViewWindow)sender;
                window.ContentRendered += (shown, args) =>
                {
                    try
                    {
                        // The map is first zoomed to the project's parts (once its basemaps are initialized).
                        RunUntil(() => ((ManageProjectViewModel)window.DataContext).Map.Extent != null);
                        action((ManageProjectViewModel)window.DataContext);
                    }
                    catch (Exception ex)
                    {
                        failure = ex;
                    }
                };
            }));
            try
            {
                _program.Ui(() => list.OpenItemCommand.Execute(project));
            }
            finally
            {
                armed = false;
                _program.Ui(list.Cleanup);
            }
            if (failure != null)
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw();
        }

        /// <summary>Runs the program's dispatcher (on its UI thread) until the condition holds.</summary>
        private static void RunUntil(Func<bool> condition)
        {
            for (var until = DateTime.Now.AddSeconds(30); !condition() && DateTime.Now < until; System.Threading.Thread.Sleep(5))
            {
                var frame = new DispatcherFrame();
                Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() => frame.Continue = false));
                Dispatcher.PushFrame(frame);
            }
        }

        [Fact]
        public void Under_the_demo_the_project_map_hands_GdbExporter_the_visible_part_types_and_waits_for_it()
        {
            File.Delete(GdbExporter.GetVisiblePartTypesPath());
            File.Delete(GdbExporter.GetVisibleCoveragespath());
            bool? allowed = null;
            bool? ribbonWhileExporting = null;
            var partTypes = new System.Collections.Generic.List<string>();
            ManageProjectViewModel map = null;
            // What the program logs (its log4net logger), kept in memory.
            var log = new log4net.Appender.MemoryAppender();
            var logs = (log4net.Repository.Hierarchy.Hierarchy)log4net.LogManager.GetRepository(typeof(App).Assembly);
            log4net.Config.BasicConfigurator.Configure(logs, log);
            try
            {
                InTheDemoProjectMap(shown =>
                {
                    map = shown;
                    allowed = map.ExportProjectCommand.CanExecute("to File Geodatabase");
                    map.ExportProjectCommand.Execute("to File Geodatabase");
                    ribbonWhileExporting = map.IsRibbonEnabled;
                    RunUntil(() => map.IsRibbonEnabled);
                    ListSerializer.Deserialize(partTypes, GdbExporter.GetVisiblePartTypesPath());
                });
            }
            finally
            {
                logs.Root.RemoveAppender(log);
            }

            Assert.True(allowed);
            Assert.Equal(new[] { "Poles" }, partTypes);
            Assert.True(File.Exists(GdbExporter.GetVisibleCoveragespath()));
            // The exporter beside the program was started (nothing failed), and the ribbon was off until its process ended.
            Assert.False(ribbonWhileExporting);
            Assert.True(map.IsRibbonEnabled);
            // (A sync check that the handheld test's device left behind may log on its own thread: not this job's.)
            Assert.DoesNotContain(log.GetEvents(), e => e.Level >= log4net.Core.Level.Error && !(e.ExceptionObject?.StackTrace ?? "").Contains("ItemSynchronizationManager"));
        }

        [Fact]
        public void Under_the_demo_the_project_map_exports_its_parts_to_csv()
        {
            var folder = Path.Combine(DesktopProgram.Root, "csv-" + Guid.NewGuid().ToString("N").Substring(0, 6));
            Directory.CreateDirectory(folder);
            string log = null;
            InTheDemoProjectMap(map =>
            {
                map.ExportProjectCommand.Execute("to CSV file");
                var export = (ExportProjectViewModel)map.CurrentLightbox.ViewModel;
                export.FolderPath = folder;
                export.BeginWorkCommand.Execute(null);
                RunUntil(() => export.CancelCloseLabel == "Close");
                log = export.ExportLog;
            });

            var csv = Directory.GetFiles(folder, "*.csv");
            Assert.True(csv.Length == 1, log);
            var lines = File.ReadAllLines(csv[0]);
            Assert.Equal(2, lines.Length);
            Assert.Contains("Poles", lines[1]);
        }

        [Fact]
        public void Under_the_demo_the_project_map_exports_its_parts_to_a_shapefile()
        {
            var folder = Path.Combine(DesktopProgram.Root, "shp-" + Guid.NewGuid().ToString("N").Substring(0, 6));
            Directory.CreateDirectory(folder);
            string log = null;
            InTheDemoProjectMap(map =>
            {
                map.ExportProjectCommand.Execute(map.ShapeExport);
                var export = (ExportProjectViewModel)map.CurrentLightbox.ViewModel;
                export.FolderPath = folder;
                export.BeginWorkCommand.Execute(null);
                RunUntil(() => export.CancelCloseLabel == "Close");
                log = export.ExportLog;
            });

            // One folder named for the project, holding the poles' shapefile, its table and their zip.
            var shp = Directory.GetFiles(folder, "Poles.shp", SearchOption.AllDirectories);
            Assert.True(shp.Length == 1, log);
            Assert.True(File.Exists(Path.ChangeExtension(shp[0], ".dbf")), log);
            Assert.True(File.Exists(Path.ChangeExtension(shp[0], ".zip")), log);
        }

        [Fact]
        public void Past_the_demo_s_expiry_the_project_map_cannot_download_a_basemap()
        {
            InTheDemoProjectMap(map =>
            {
                // Zoomed in to a field on the online imagery.
                map.Map.Extent = new ESRI.ArcGIS.Client.Geometry.Envelope(-9017500, 5168500, -9016500, 5169500);
                var licences = App.Kernel.Get<SELVEREN.Common.Licensing.LicenseProvider<AspectLicense>>("Volume");
                var demo = licences.GetStoredLicense();
                demo.Expiration = DateTime.Now.AddDays(-1);
                licences.SaveLicense(demo);

                Assert.False(map.BaseMap.DownloadBaseMapCommand.CanExecute(null));
            });
        }

        [Fact]
        public void Under_the_demo_a_report_from_the_project_map_shows_the_project_and_its_parts()
        {
            XtraReport report = null;
            InTheDemoProjectMap(map =>
            {
                var window = System.Windows.Application.Current.Windows.OfType<ProjectViewWindow>().Last();
                map.GenerateReportCommand.Execute(window.FindName("ScaleBar"));
                var properties = (GenerateReportViewModel)map.CurrentLightbox.ViewModel;
                properties.ReportTitle = "Pole survey";
                properties.ReportAttributes.Attributes.Single(attribute => attribute.Name == "Owner").Selected = true;
                properties.ViewReportCommand.Execute(null);
                report = ((DevExpress.Xpf.Printing.DocumentPreview)window.FindName("ReportPrintPreviewWindow")).Model.Report;
            });

            // The map page (title block and legend), then the parts list: the pole, by its owner.
            var content = report.Pages.SelectMany(page => page.Content).ToList();
            var texts = content.OfType<XRControl>().Select(control => control.Text).ToList();
            Assert.Contains("Pole survey", texts);
            Assert.Contains("Location: North field", texts);
            Assert.Contains("Poles", texts);
            var parts = content.OfType<WinControlContainer>().Select(grid => (System.Data.DataTable)((DevExpress.XtraGrid.GridControl)grid.WinControl).DataSource).Single(table => table.Rows.Count > 0);
            Assert.Equal(new object[] { "City" }, parts.Rows.Cast<System.Data.DataRow>().Single().ItemArray);
        }

        [Fact]
        public void A_basemap_downloaded_on_the_project_map_is_a_tile_cache_with_the_tiles_of_each_level()
        {
            using (var server = new LocalArcGISServer())
            {
                BaseMapViewModel basemap = null;
                InTheDemoProjectMap(map =>
                {
                    basemap = map.BaseMap;
                    // A view 2 km wide, where a tile's row and column differ.
                    map.Map.Extent = new ESRI.ArcGIS.Client.Geometry.Envelope(-13047000, 4035000, -13045000, 4037000);
                    // The command's gate lets no DEMO download: the test starts behind it, at the command's action.
                    typeof(BaseMapViewModel).GetMethod("DownloadBaseMap", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(basemap, null);
                    RunUntil(() => basemap.ProgressState == ProgressState.CreationComplete || basemap.ProgressState == ProgressState.Error);
                });

                Assert.Equal(ProgressState.CreationComplete, basemap.ProgressState);
                // The deepest level's corners are asked first (here all one tile), then each listed tile once.
                var tiles = new[] { new[] { 0, 0, 0 }, new[] { 1, 0, 0 }, new[] { 2, 1, 0 }, new[] { 3, 3, 1 } };
                var asked = server.Requests.Where(r => r.Contains("/World_Imagery/MapServer/tile/")).Select(r => r.Split('?')[0].Split(new[] { "/tile/" }, StringSplitOptions.None)[1]);
                Assert.Equal(tiles.Select(t => string.Join("/", t)), asked.Skip(4));
                var cache = Path.Combine(new SynchableItemLocatorService<ProjectInfo>().GetItemDirectoryPath(Locations.ActiveProjectDirectory, basemap.ProjectId), Locations.BasemapFolderName);
                var layer = new ESRI.ArcGIS.Mobile.DataProducts.RasterData.TileCacheMapLayer(cache);
                layer.Open();
                Assert.Equal(-13047000, layer.FullExtent.XMin);
                foreach (var tile in tiles)
                {
                    var file = Directory.GetFiles(Path.Combine(cache, "_alllayers", string.Format("L{0:d2}", tile[0]), string.Format("R{0:x8}", tile[1])), string.Format("C{0:x8}.*", tile[2])).Single();
                    using (var image = new System.Drawing.Bitmap(file))
                        Assert.Equal(LocalArcGISServer.TileColor(tile[0], tile[1], tile[2]).ToArgb(), image.GetPixel(128, 128).ToArgb());
                }
            }
        }

        [Fact]
        public void A_basemap_downloaded_again_into_the_folder_of_an_earlier_download_succeeds()
        {
            var folder = Path.Combine(DesktopProgram.Root, "basemap-" + Guid.NewGuid().ToString("N"));
            var extent = new ESRI.ArcGIS.Client.Geometry.Envelope(-13047000, 4035000, -13045000, 4037000);
            using (new LocalArcGISServer())
            {
                var downloader = new SELVEREN.Aspect.Desktop.ArcGIS.Basemap.LocalTileCacheDownloader(
                    new SELVEREN.Aspect.Desktop.ArcGIS.Basemap.ArcGISOnlineTileCacheServiceProxy(BasemapUrl.WorldImagery),
                    new SELVEREN.Common.Storage.FileEx(), new SELVEREN.Common.Storage.DirectoryEx());
                Assert.True(downloader.DownloadCache(folder, extent));
                // The second run finds the tiles, conf.xml and conf.cdi of the first.
                Assert.True(downloader.DownloadCache(folder, extent));
            }
        }

        [Fact]
        public void The_basemap_lightbox_of_the_project_map_binds_only_commands_its_view_model_can_answer()
        {
            var commands = XDocument.Load(Path.Combine(DesktopProgram.SourceFolder, "Views", "Controls", "BasemapDownloadLightBox.xaml"))
                .Descendants().Select(e => (string)e.Attribute("Command")).Where(c => c != null).Select(c => c.Split(' ', '}')[1]).ToList();
            InTheDemoProjectMap(map =>
            {
                // WPF asks each bound command whether it can run, whenever commands are requeried.
                foreach (var command in commands)
                    ((System.Windows.Input.ICommand)typeof(BaseMapViewModel).GetProperty(command).GetValue(map.BaseMap)).CanExecute(null);
            });
        }

        [Fact]
        public void A_layer_filter_on_the_project_map_hides_the_parts_that_do_not_match_until_it_is_removed()
        {
            InTheDemoProjectMap(map =>
            {
                var poles = map.LayerManager.ObjectLayers.Single(layer => layer.LayerName == "Poles");
                var graphics = (SpatialFeatureLayer)poles.FeaturesLayer;
                poles.ShowFilterOptionsCommand.Execute(null);
                var editor = (LayerFilterEditorViewModel)map.CurrentLightbox.ViewModel;
                var condition = (EditableAttributeFilter)editor.Filter.Filters.Single();
                Assert.Equal("Owner", condition.Attribute.Name);
                condition.Value = "Coop";
                editor.ApplyCommand.Execute(null);

                Assert.Equal("Poles filter (0/1)", poles.FilterHeader);
                Assert.Empty(graphics.Graphics);

                editor.RemoveFilterCommand.Execute(null);

                Assert.Equal("Poles filter (1/1)", poles.FilterHeader);
                Assert.Single(graphics.Graphics);
            });
        }

        [Fact]
        public void A_layer_taken_off_the_project_map_no_longer_counts_in_its_part_totals()
        {
            InTheDemoProjectMap(map =>
            {
                var poles = map.LayerManager.ObjectLayers.Single(layer => layer.LayerName == "Poles");
                Assert.Equal(1, map.LayerManager.TotalGraphics);
                Assert.Equal(1, map.LayerManager.TotalVisibleGraphics);

                map.LayerManager.RemoveMultiLayer(poles);

                Assert.Equal(0, map.LayerManager.TotalGraphics);
                Assert.Equal(0, map.LayerManager.TotalVisibleGraphics);
            });
        }

        [Fact]
        public void A_part_deleted_on_the_project_map_comes_back_on_undo_and_goes_again_on_redo()
        {
            InTheDemoProjectMap(map =>
            {
                var poles = (SpatialFeatureLayer)map.LayerManager.ObjectLayers.Single(layer => layer.LayerName == "Poles").FeaturesLayer;
                map.ToggleEditModeCommand.Execute(null);
                poles.Graphics.Single().Select();
                Assert.True(map.DeleteSelectedCommand.CanExecute(null));
                map.DeleteSelectedCommand.Execute(null);
                Assert.Empty(poles.Graphics);

                Assert.True(map.UndoCommand.CanExecute(null));
                map.UndoCommand.Execute(null);
                Assert.Single(poles.Graphics);

                Assert.True(map.RedoCommand.CanExecute(null));
                map.RedoCommand.Execute(null);
                Assert.Empty(poles.Graphics);
            });
        }
    }
}
