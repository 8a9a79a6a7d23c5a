using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using GalaSoft.MvvmLight.Messaging;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D8 export: the project map's export lightbox (KML, the format the free version keeps) over
    /// the opened project, through 004's exporter.
    /// </summary>
    [Collection("Desktop program")]
    public class ProjectExportTests : IDisposable
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        private readonly ProjectManager _projects = App.Kernel.Get<ProjectManager>();

        public void Dispose()
        {
            _program.Ui(_projects.UnloadCurrentProject);
        }

        [Fact]
        public void The_opened_project_is_exported_to_kml_into_the_chosen_folder()
        {
            _program.FreeVersion();
            var list = _program.Ui(() => new ViewModelLocator().ProjectList);
            _program.Ui(() => Messenger.Default.Send<NotificationMessage, ProjectListViewModel>(new NotificationMessage(Notifications.Reload)));
            _program.WaitFor(() => list.SynchableItemListState == SynchableItemListState.ItemsLoaded || list.SynchableItemListState == SynchableItemListState.NoItemsFound, "the project list");
            var name = "Field K " + Guid.NewGuid().ToString("N").Substring(0, 6);
            _program.Ui(() =>
            {
                list.PageCommands.Single(command => command.CommandLabel == "Create New Project").Command.Execute(null);
                list.EditingItemInfoViewModel.ItemName = name;
                list.EditingItemInfoViewModel.Location = "North field";
                list.EditingItemInfoViewModel.CreatedBy = "J. Doe";
                list.CommitItemInfoEditCommand.Execute(null);
            });
            var project = list.Items.Single(item => item.ItemName == name);
            _program.Ui(list.Cleanup);

            // Opened as the project list opens it, then the lightbox the map's KML export shows.
            var folder = Path.Combine(DesktopProgram.Root, "kml-" + Guid.NewGuid().ToString("N").Substring(0, 6));
            Directory.CreateDirectory(folder);
            _program.Ui(() => _projects.LoadProject(ProjectFactory.GetProject(project.ItemInfo, StorageEngine.SqlCE)));
            var export = _program.Ui(() => _program.Locator.ExportProjectViewModel);
            _program.Ui(() =>
            {
                export.OnLightboxLoad(ExportProjectViewModel.GetLightboxBundle(ExportFileType.Kml, new System.Collections.Generic.List<string>(), new System.Collections.Generic.List<string>()));
                export.FolderPath = folder;
                export.BeginWorkCommand.Execute(null);
            });
            _program.WaitFor(() => export.CancelCloseLabel == "Close", "the export");

            var kml = Directory.GetFiles(folder, "*.kml", SearchOption.AllDirectories);
            Assert.True(kml.Length == 1, export.ExportLog);
            Assert.Equal(name + ".kml", Path.GetFileName(kml[0]));
            Assert.Equal("kml", XDocument.Load(kml[0]).Root.Name.LocalName);
        }
    }
}
