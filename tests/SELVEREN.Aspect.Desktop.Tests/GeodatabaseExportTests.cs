using System;
using System.IO;
using System.Linq;
using System.Windows.Threading;
using GalaSoft.MvvmLight.Messaging;
using LicenseServer;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using GdbExporter = SELVEREN.Aspect.GdbExporterApp.GdbExporter;
using ListSerializer = SELVEREN.Aspect.GdbExporterApp.ListSerializer;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D8 export to a file geodatabase: under the 15-day demo the project map writes the visible
    /// part types and coverages to the temp folder and starts 004's GdbExporter.exe (beside the
    /// program, as built) with the project's name, id and folder, waiting for it to end. The
    /// exporter's own window can't run here (its Main calls Application.Run, which the test run's
    /// stand-in of WPF lacks, so the process ends at once); what it does is in GdbExporter.Tests.
    /// </summary>
    [Collection("Desktop program")]
    public class GeodatabaseExportTests
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;

        [Fact]
        public void Under_the_demo_the_project_map_hands_GdbExporter_the_visible_part_types_and_waits_for_it()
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
            _program.Ui(() => Messenger.Default.Send<NotificationMessage, ProjectListViewModel>(new NotificationMessage(Notifications.Reload)));
            _program.WaitFor(() => list.SynchableItemListState == SynchableItemListState.ItemsLoaded || list.SynchableItemListState == SynchableItemListState.NoItemsFound, "the project list");
            var name = "Field G " + Guid.NewGuid().ToString("N").Substring(0, 6);
            _program.Ui(() =>
            {
                list.PageCommands.Single(command => command.CommandLabel == "Create New Project").Command.Execute(null);
                list.EditingItemInfoViewModel.ItemName = name;
                list.EditingItemInfoViewModel.Location = "North field";
                list.EditingItemInfoViewModel.CreatedBy = "J. Doe";
                list.CommitItemInfoEditCommand.Execute(null);
            });
            var project = list.Items.Single(item => item.ItemName == name);
            // A part type in the project (as a part of a catalog type added on the map brings it).
            var projects = App.Kernel.Get<ProjectManager>();
            _program.Ui(() =>
            {
                projects.LoadProject(ProjectFactory.GetProject(project.ItemInfo, StorageEngine.SqlCE));
                var symbol = SymbolSettings.New();
                projects.CurrentProject.Storage.Add(symbol);
                projects.CurrentProject.Storage.Add(new SpatialFeatureType("Poles", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, Guid.NewGuid()) { SymbolSettingsKey = symbol.Key });
                projects.UnloadCurrentProject();
            });
            File.Delete(GdbExporter.GetVisiblePartTypesPath());
            File.Delete(GdbExporter.GetVisibleCoveragespath());

            // The map window, once shown (its own Loaded handler has laid out the map's layers), exports.
            bool? allowed = null;
            bool? ribbonWhileExporting = null;
            var partTypes = new System.Collections.Generic.List<string>();
            ManageProjectViewModel map = null;
            var armed = true;
            System.Windows.EventManager.RegisterClassHandler(typeof(ProjectViewWindow), System.Windows.FrameworkElement.LoadedEvent, new System.Windows.RoutedEventHandler((sender, e) =>
            {
                if (!armed)
                    return;
                armed = false;
                var window = (ProjectViewWindow)sender;
                window.ContentRendered += (shown, args) =>
                {
                    map = (ManageProjectViewModel)window.DataContext;
                    allowed = map.ExportProjectCommand.CanExecute("to File Geodatabase");
                    map.ExportProjectCommand.Execute("to File Geodatabase");
                    ribbonWhileExporting = map.IsRibbonEnabled;
                    // The window stays open (its dispatcher running) until the exporter has ended.
                    for (var until = DateTime.Now.AddSeconds(30); !map.IsRibbonEnabled && DateTime.Now < until; System.Threading.Thread.Sleep(5))
                    {
                        var frame = new DispatcherFrame();
                        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() => frame.Continue = false));
                        Dispatcher.PushFrame(frame);
                    }
                    ListSerializer.Deserialize(partTypes, GdbExporter.GetVisiblePartTypesPath());
                };
            }));
            // What the program logs (its log4net logger), kept in memory.
            var log = new log4net.Appender.MemoryAppender();
            log4net.Config.BasicConfigurator.Configure(log4net.LogManager.GetRepository(typeof(App).Assembly), log);
            try
            {
                _program.Ui(() => list.OpenItemCommand.Execute(project));
            }
            finally
            {
                armed = false;
                log4net.LogManager.GetRepository(typeof(App).Assembly).ResetConfiguration();
                _program.Ui(list.Cleanup);
            }

            Assert.True(allowed);
            Assert.Equal(new[] { "Poles" }, partTypes);
            Assert.True(File.Exists(GdbExporter.GetVisibleCoveragespath()));
            // The exporter beside the program was started (nothing failed), and the ribbon was off until its process ended.
            Assert.False(ribbonWhileExporting);
            Assert.True(map.IsRibbonEnabled);
            Assert.DoesNotContain(log.GetEvents(), e => e.Level >= log4net.Core.Level.Error);
        }
    }
}
