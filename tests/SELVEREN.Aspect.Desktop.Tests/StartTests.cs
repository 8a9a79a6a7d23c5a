using System.IO;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Features.Catalog;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D1: the program's start on an empty home, from App's startup to the page the loading checks lead to.
    /// </summary>
    [Collection("Desktop program")]
    public class StartTests
    {
        [Fact]
        public void Start_shows_the_main_window_whose_loading_page_makes_folders_and_catalog_then_asks_for_a_licence_which_skip_passes()
        {
            var program = DesktopProgram.Instance;

            Assert.Equal(@"Views\MainWindow.xaml", program.App.StartupUri.OriginalString);
            Assert.IsType<MainViewModel>(program.Ui(() => program.MainWindow.DataContext));
            // No licence on this machine yet: licensing.
            Assert.Equal(new[] { NavigationRequest.Licensing }, program.StartPages);

            // The folders, the preferences' project data folder (~/Aspect) and the default catalog (made once,
            // from the parts list the library ships), in the managers the whole program shares.
            Assert.Equal(program.Projects, Locations.DesktopProjects);
            Assert.True(Directory.Exists(program.Projects));
            Assert.True(Directory.Exists(Locations.DemoPath));
            var catalogs = App.Kernel.Get<CatalogManager>();
            var catalog = Assert.Single(catalogs.ExistingCatalogs, info => info.Name == LoadingViewModel.DefaultCatalogName);
            Assert.NotNull(catalog);

            // Skip on the activation page: the free version's main menu (then no licence again, as at the start).
            program.Unlicensed();
            var activation = program.Ui(() => new ViewModelLocator().Activation);
            program.Ui(() => activation.SkipCommand.Execute(null));
            Assert.Equal(new[] { NavigationRequest.MainMenu }, program.TakeNavigations());
            program.Unlicensed();
        }
    }
}
