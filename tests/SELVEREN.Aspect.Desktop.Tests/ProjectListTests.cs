/*
 * Drives the project list view model on the UI thread to create, edit, open and delete projects,
 * and checks the folders and database files left in the projects folder. The constructor builds
 * and reloads a list for each test, and Dispose cleans it up. Create goes through the page's
 * create command and the edit view model, then returns the item the list shows under that name.
 * The delete confirmation is answered in advance through the program. The open test watches the
 * project window's Loaded event to record what the window shows.
 */
using System;
using System.IO;
using System.Linq;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D5: the project list (projects on this machine; no handheld is connected).
    /// </summary>
    [Collection("Desktop program")]
    public class ProjectListTests : IDisposable
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        /// <summary>
        /// Belongs to one test and is cleaned up in Dispose, so it stops reacting once that test
        /// ends.
        /// </summary>
        private readonly ProjectListViewModel _list;

        public ProjectListTests()
        {
            _list = _program.Ui(() => new ViewModelLocator().ProjectList);
            _program.ReloadProjects(_list);
        }

        public void Dispose()
        {
            _program.Ui(_list.Cleanup);
        }

        private ProjectViewModel Create(string name)
        {
            _program.Ui(() =>
            {
                // Found by its label, so renaming the command breaks this lookup.
                var create = _list.PageCommands.Single(command => command.CommandLabel == "Create New Project").Command;
                Assert.True(create.CanExecute(null));
                create.Execute(null);
                var info = _list.EditingItemInfoViewModel;
                info.ItemName = name;
                info.Location = "North field";
                info.CreatedBy = "J. Doe";
                info.JobNumber = "17";
                _list.CommitItemInfoEditCommand.Execute(null);
            });
            // Single fails if the name is listed twice or not at all.
            return _list.Items.Single(item => item.ItemName == name);
        }

        [Fact]
        public void A_project_is_created_edited_and_deleted_from_the_desktop()
        {
            // A random suffix keeps names unique across runs, since projects remain in the shared
            // folder.
            var project = Create("Field A " + Guid.NewGuid().ToString("N").Substring(0, 6));
            var folder = Path.Combine(_program.Projects, project.ItemId.ToString());
            // Each project gets a folder named after its id, holding a database named after the
            // project.
            Assert.True(File.Exists(Path.Combine(folder, project.ItemName + ".jam")), "the project's database");
            Assert.Equal(SynchableItemListState.ItemsLoaded, _list.SynchableItemListState);

            // Its details, changed and kept (read again from the folder).
            _program.Ui(() =>
            {
                _list.EditItemInfoCommand.Execute(project);
                _list.EditingItemInfoViewModel.Location = "South field";
                _list.CommitItemInfoEditCommand.Execute(null);
            });
            // Saving finishes in the background, and the list allows navigating away only once it
            // is done.
            _program.WaitFor(() => _list.CanNavigateAway(), "the details to be saved");
            // Reloaded from disk, so the values checked are the ones written, including unchanged
            // fields such as the job number.
            _program.ReloadProjects(_list);
            project = _list.Items.Single(item => item.ItemId == project.ItemId);
            Assert.Equal("South field", project.Location);
            Assert.Equal("17", project.JobNumber);

            // Deleted from the desktop once the question is answered.
            _program.Answer<ProjectDeletionConfirmation>("buttonDesktop");
            _program.Ui(() => _list.DeleteItemCommand.Execute(project));
            Assert.DoesNotContain(project, _list.Items);
            Assert.False(Directory.Exists(folder));
        }

        [Fact]
        public void A_project_opens_in_the_project_map_window_and_is_unloaded_when_it_closes()
        {
            var project = Create("Field O " + Guid.NewGuid().ToString("N").Substring(0, 6));
            object map = null;
            string opened = null;
            // A class handler fires for whichever window the command creates and records its data
            // context and the project loaded at that moment; class handlers cannot be removed, so
            // it stays registered for the rest of the run.
            System.Windows.EventManager.RegisterClassHandler(typeof(ProjectViewWindow), System.Windows.FrameworkElement.LoadedEvent, new System.Windows.RoutedEventHandler((sender, e) =>
            {
                map = ((ProjectViewWindow)sender).DataContext;
                opened = Ninject.ResolutionExtensions.Get<SELVEREN.Aspect.Projects.ProjectManager>(App.Kernel).CurrentProject.Storage.GetProjectInfo().Name;
            }));

            // The assertions after this call expect the window to have opened and closed within
            // it.
            _program.Ui(() => _list.OpenItemCommand.Execute(project));

            Assert.IsType<ManageProjectViewModel>(map);
            Assert.Equal(project.ItemName, opened);
            Assert.Null(Ninject.ResolutionExtensions.Get<SELVEREN.Aspect.Projects.ProjectManager>(App.Kernel).CurrentProject);
        }

        [Fact]
        public void A_name_in_use_is_refused_and_an_unconfirmed_delete_keeps_the_project()
        {
            var project = Create("Field B " + Guid.NewGuid().ToString("N").Substring(0, 6));

            _program.Ui(() =>
            {
                // Single works here only while the create command is the list's one page command.
                _list.PageCommands.Single().Command.Execute(null);
                var info = _list.EditingItemInfoViewModel;
                // Upper-cased to show that the name check ignores case.
                info.ItemName = project.ItemName.ToUpperInvariant();
                info.Location = "x";
                info.CreatedBy = "y";
                Assert.Equal("A project with the specified name already exists.", info["ItemName"]);
                Assert.False(_list.CommitItemInfoEditCommand.CanExecute(null));
                // Cancelled so the refused entry is not left open.
                _list.CancelItemInfoEditCommand.Execute(info);
            });

            // No answer to the confirmation is prepared this time, and the delete does not go
            // ahead.
            _program.Ui(() => _list.DeleteItemCommand.Execute(project));
            Assert.Contains(project, _list.Items);
            Assert.True(Directory.Exists(Path.Combine(_program.Projects, project.ItemId.ToString())));
        }
    }
}
