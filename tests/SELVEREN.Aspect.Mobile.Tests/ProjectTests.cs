/*
 * Drives the new project and open project view models while each is bound to its form, then checks
 * what was stored in the shared project folder. The constructor empties the active project folder,
 * so each test starts with no stored project. CreateProject makes a project through the same
 * screen and then unloads it, so the manager has nothing loaded afterwards. One ProjectManager per
 * test instance is passed to every view model, so the checks see the project a screen has just
 * created.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SELVEREN.Aspect.Mobile.ViewModels;
using SELVEREN.Aspect.Mobile.Views;
using SELVEREN.Aspect.Projects;
using Xunit;

namespace SELVEREN.Aspect.Mobile.Tests
{
    /// <summary>
    /// M3 and M4: the new project and open project screens, their view models bound to the
    /// program's forms, with projects stored as the program stores them.
    /// </summary>
    [Collection("Settings folder")]
    public class ProjectTests
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so this manager and its loaded project never
        /// carry over between tests.
        /// </summary>
        private readonly ProjectManager _projectManager = new ProjectManager();

        public ProjectTests()
        {
            // Directory.Delete throws on a missing folder, hence the check.
            if (Directory.Exists(Locations.ActiveProjectDirectory))
                Directory.Delete(Locations.ActiveProjectDirectory, true);
        }

        private NewProjectViewModel CreateProject(RecordingPrompter prompter, string name, string location, string creator)
        {
            var viewModel = new NewProjectViewModel(prompter, _projectManager);
            // Disposing the form at the end of the block does not unload the project; the next
            // line does that.
            using (new NewProjectForm { ViewModel = viewModel })
            {
                viewModel.Name = name;
                viewModel.Location = location;
                viewModel.Creator = creator;
                viewModel.CreateProjectCommand.Execute(null);
            }
            _projectManager.UnloadCurrentProject();
            return viewModel;
        }

        [Fact]
        public void NewProjectIsStoredWithItsDetailsAndLoaded()
        {
            var prompter = new RecordingPrompter();
            var viewModel = new NewProjectViewModel(prompter, _projectManager);
            using (new NewProjectForm { ViewModel = viewModel })
            {
                viewModel.Name = "North Field";
                viewModel.Location = "Farm 7";
                viewModel.Creator = "Ann";
                viewModel.JobNumber = "J-17";
                viewModel.CreateProjectCommand.Execute(null);
                // Creating a project also loads it, so CurrentProject is already set while the
                // form is open.
                Assert.NotNull(_projectManager.CurrentProject);
                Assert.Equal("North Field", _projectManager.CurrentProject.Storage.GetProjectInfo().Name);
            }
            _projectManager.UnloadCurrentProject();

            // Single fails unless exactly one project is stored, which the constructor's cleanup
            // allows.
            var stored = ProjectFactory.FindLocalProjects().Keys.Single();
            Assert.Equal("North Field", stored.Name);
            Assert.Equal("Farm 7", stored.Location);
            Assert.Equal("Ann", stored.CreatedBy);
            Assert.Equal("J-17", stored.JobNumber);
            Assert.Empty(prompter.Messages);
        }

        [Fact]
        public void ProjectNameMustBeGivenAndUnused()
        {
            CreateProject(new RecordingPrompter(), "North Field", "Farm 7", "Ann");

            var prompter = new RecordingPrompter();
            var viewModel = new NewProjectViewModel(prompter, _projectManager);
            using (new NewProjectForm { ViewModel = viewModel })
            {
                viewModel.Location = "Farm 8";
                viewModel.Creator = "Bob";
                // The indexer returns the validation message for a property: with Name unset it
                // gives the missing-name message, and the command cannot run.
                Assert.Equal("Enter a name for the project.", viewModel["Name"]);
                Assert.False(viewModel.CreateProjectCommand.CanExecute(null));

                // This differs from the stored name only in case and still counts as taken, so the
                // name check ignores case.
                viewModel.Name = "north field";
                Assert.Equal("A project with that name already exists.", viewModel["Name"]);
                Assert.False(viewModel.CreateProjectCommand.CanExecute(null));
                // Running the command although CanExecute is false creates nothing; it reports the
                // clash through the prompter.
                viewModel.CreateProjectCommand.Execute(null);
            }

            Assert.Equal(new[] { "A project with that name already exists." }, prompter.Messages);
            Assert.Null(_projectManager.CurrentProject);
            Assert.Single(ProjectFactory.FindLocalProjects());
        }

        [Fact]
        public void OpenProjectListsSortsAndChoosesAProject()
        {
            CreateProject(new RecordingPrompter(), "North Field", "Farm 7", "Ann");
            CreateProject(new RecordingPrompter(), "East Orchard", "Farm 2", "Bob");

            var viewModel = new OpenProjectViewModel(new RecordingPrompter(), _projectManager, new Features.Catalog.CatalogManager());
            using (var form = new OpenProjectForm { ViewModel = viewModel })
            {
                // Before sorting, the names are in ascending order; one call to SortProjects
                // reverses them.
                Assert.Equal(new[] { "East Orchard", "North Field" }, viewModel.Projects.Select(p => p.Name));
                viewModel.SortProjects();
                Assert.Equal(new[] { "North Field", "East Orchard" }, viewModel.Projects.Select(p => p.Name));

                viewModel.OpenProjectCommand.Execute(viewModel.Projects[1]);
                Assert.Equal(DialogResult.OK, form.DialogResult);
            }
            // The chosen project's info can still be read after the form is disposed.
            Assert.Equal("East Orchard", viewModel.SelectedProjectInfo.Name);
        }
    }
}
