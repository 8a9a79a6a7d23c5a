/*
 * Exercises the preferences and update view models on the UI thread and checks their effects on
 * disk and in the program's shared state. Saved reads the preferences file back, so assertions
 * cover what is persisted, not only what the view model shows. The folder tests compare the view
 * model, Locations and the saved file. The first one restores the original folder and unit in a
 * finally block, because every test in the collection shares the same program. The update tests
 * run a local server and wait for the background version check or download to end before
 * asserting.
 */
using System;
using System.IO;
using System.Linq;
using GalaSoft.MvvmLight.Messaging;
using LicenseServer;
using Ninject;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Serialization;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D3: the preferences page (project data folder, measure units); D4: the software update check and download.
    /// </summary>
    [Collection("Desktop program")]
    public class PreferencesTests
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;

        private static Preferences Saved()
        {
            // Deserialized afresh on each call, so a value written since the last read is seen.
            return new XmlSerializer<Preferences>().Deserialize(Locations.PreferencesPath);
        }

        [Fact]
        public void A_new_project_data_folder_gets_a_copy_of_the_data_and_the_program_works_there()
        {
            var moved = Path.Combine(DesktopProgram.Root, "Moved");
            // A marker file in the current folder shows whether the move carries existing data
            // across.
            File.WriteAllText(Path.Combine(_program.Projects, "kept.txt"), "data");
            var preferences = _program.Ui(() => new ViewModelLocator().Preferences);
            Assert.Equal(_program.Projects, preferences.ProjectDataPath);
            // Saving is not offered while the path is unchanged.
            Assert.False(preferences.SaveProjectDataPathCommand.CanExecute(null));

            try
            {
                _program.Ui(() =>
                {
                    preferences.ShowProjectDataPathCommand.Execute(null);
                    preferences.ProjectDataPath = moved;
                    preferences.SaveProjectDataPathCommand.Execute(null);
                });

                Assert.Equal("data", File.ReadAllText(Path.Combine(moved, "kept.txt")));
                Assert.Equal(moved, Locations.DesktopProjects);
                Assert.Equal(moved, Saved().ProjectDataPath);
                // The project manager resolved from the kernel also points at the new folder, so
                // projects opened later are read from there.
                Assert.Equal(moved, App.Kernel.Get<ProjectManager>().ProjectPath);

                // Units are saved as soon as they are picked.
                _program.Ui(() => preferences.MeasureUnit = MeasureUnit.Meter);
                // Read from the file, not the view model, to show the unit was written without a
                // separate save.
                Assert.Equal(MeasureUnit.Meter, Saved().MeasureUnit);
            }
            finally
            {
                // Restores the original folder and feet whether or not the asserts passed, so
                // later tests in the collection find the usual layout.
                _program.Ui(() =>
                {
                    preferences.MeasureUnit = MeasureUnit.Foot;
                    preferences.ProjectDataPath = _program.Projects;
                    preferences.SaveProjectDataPathCommand.Execute(null);
                });
            }
            Assert.Equal(_program.Projects, Locations.DesktopProjects);
        }

        [Fact]
        public void A_folder_that_cannot_be_made_leaves_the_data_where_it_is()
        {
            var file = Path.Combine(DesktopProgram.Root, "a-file");
            // A file sitting where a folder is expected makes any path beneath it impossible to
            // create.
            File.WriteAllText(file, string.Empty);
            var preferences = _program.Ui(() => new ViewModelLocator().Preferences);

            _program.Ui(() =>
            {
                preferences.ProjectDataPath = Path.Combine(file, "Projects");
                preferences.SaveProjectDataPathCommand.Execute(null);
            });

            // The failed save reverts the shown path as well as leaving the stored one untouched.
            Assert.Equal(_program.Projects, preferences.ProjectDataPath);
            Assert.Equal(_program.Projects, Locations.DesktopProjects);
            Assert.Equal(_program.Projects, Saved().ProjectDataPath);
        }

        [Fact]
        public void The_update_check_reports_an_update_server_that_does_not_answer()
        {
            using (new RefusingLicenseServer("http://localhost:8642/"))
            {
                var update = _program.Ui(() => new ViewModelLocator().Update);
                // The check runs in the background; waiting on both conditions ensures it has
                // ended and filled in a version.
                _program.WaitFor(() => !update.VersionCheckInProgress && update.AvailableVersion != null, "the version check");

                Assert.Equal("The update server is unavailable.", update.ErrorText);
                // With no answer, the available version falls back to the current one, so nothing
                // can be downloaded or installed, though the check can be run again.
                Assert.Equal(update.CurrentVersion, update.AvailableVersion);
                Assert.False(update.ToggleDownloadCommand.CanExecute(null));
                Assert.False(update.InstallCommand.CanExecute(null));
                Assert.True(update.RefreshVersionCommand.CanExecute(null));
            }
        }

        [Fact]
        public void A_newer_version_the_update_server_offers_is_downloaded_and_can_be_installed()
        {
            // The server on the address the program builds from its setting.
            using (new RefusingLicenseServer(SELVEREN.Common.Licensing.LicenseServer.SoftwareUpdateUrl.GetLeftPart(UriPartial.Authority) + "/", "2.3.1.0"))
            {
                var update = _program.Ui(() => new ViewModelLocator().Update);
                _program.WaitFor(() => !update.VersionCheckInProgress && update.AvailableVersion != null, "the version check");
                // The server's reply is the version the view model offers, and the test name
                // treats it as newer than the running build.
                Assert.Equal("2.3.1.0", update.AvailableVersion);

                _program.Ui(() => update.ToggleDownloadCommand.Execute(null));
                _program.WaitFor(() => !update.DownloadInProgress, "the download");

                // The error text is passed as the failure message, so a failed download reports
                // why.
                Assert.True(update.InstallAvailable, update.ErrorText);
                Assert.True(update.InstallCommand.CanExecute(null));
            }
        }
    }
}
