using System.IO;
using System.Linq;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features.Catalog;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D1: the program's start, from App's startup to the page the loading checks lead to.
    /// </summary>
    [Collection("Desktop program")]
    public class StartTests
    {
        [Fact]
        public void Start_loads_the_main_window_whose_loading_page_prepares_folders_and_catalog_then_asks_for_a_licence()
        {
            var program = DesktopProgram.Instance;
            program.Unlicensed();
            Assert.Equal(@"Views\MainWindow.xaml", program.App.StartupUri.OriginalString);

            MainWindow window = null;
            LoadingViewModel loading = null;
            program.Ui(() =>
            {
                // What the main window's markup builds: its view model, its loading page's view
                // model (both from the locator in App.xaml), then the window is shown.
                var locator = new ViewModelLocator();
                Assert.NotNull(locator.Main);
                window = new MainWindow();
                loading = locator.Loading;
                window.Show();
            });

            program.WaitFor(() => program.TakeNavigations().Contains(NavigationRequest.Licensing), "the licensing page");
            program.Ui(() =>
            {
                window.Close();
                GalaSoft.MvvmLight.Messaging.Messenger.Default.Unregister(window);
                loading.Cleanup();
            });

            // The folders, the preferences' project data folder and the default catalog (made once,
            // from the parts list the library ships).
            Assert.Equal(program.Projects, Locations.DesktopProjects);
            Assert.True(Directory.Exists(Locations.DemoPath));
            var catalogs = App.Kernel.Get<CatalogManager>();
            var catalog = Assert.Single(catalogs.ExistingCatalogs);
            Assert.Equal(LoadingViewModel.DefaultCatalogName, catalog.Name);
        }
    }
}
