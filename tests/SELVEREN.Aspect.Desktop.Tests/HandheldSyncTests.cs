/*
 * Runs the shared desktop program against a simulated handheld whose files lie in a new folder
 * under the run's root, and drives the project list's commands as a user does. Each test connects
 * the device in its constructor and waits until the list sees it; Dispose disconnects it and
 * cleans the list up. Projects are created from the list, filled by opening their file directly,
 * then synchronized, and the tests check where each one ends up. Catalog copies that fail in
 * either direction must leave the catalog in error, and an attribute edited on both sides must
 * raise a single prompt whose answer ends up in both files.
 */
using System;
using System.Collections.Generic;
using System.Devices;
using System.IO;
using System.Linq;
using System.Windows;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using Ninject;
using SELVEREN.Aspect.Desktop.Synchronization;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Serialization;
using SELVEREN.MobileBridge.MobileDevice;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D7: the project list with the simulated handheld plugged in: a desktop project is
    /// synchronized onto the handheld; a part edited on both sides is synchronized again.
    /// </summary>
    [Collection("Desktop program")]
    public class HandheldSyncTests : IDisposable
    {
        /// <summary>
        /// Instance starts the program once, on first use. Every class in the "Desktop program"
        /// collection shares it, and xUnit runs the tests of one collection one after another.
        /// </summary>
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        /// <summary>
        /// Each test gets its own handheld folder, named with six hex characters from a new Guid,
        /// so files left by an earlier test are not found.
        /// </summary>
        private readonly string _handheld = Path.Combine(DesktopProgram.Root, "handheld-" + Guid.NewGuid().ToString("N").Substring(0, 6));
        private readonly ProjectListViewModel _list;

        public HandheldSyncTests()
        {
            RemoteDeviceManager.ConnectSimulatedDevice(_handheld);
            // The view model is made on the UI thread, where the view would make it.
            _list = _program.Ui(() => new ViewModelLocator().ProjectList);
            // Fails after WaitFor's thirty seconds if the list never reports the device.
            _program.WaitFor(() => _list.DevicePresent, "the handheld");
        }

        public void Dispose()
        {
            RemoteDeviceManager.DisconnectSimulatedDevice();
            _program.Ui(_list.Cleanup);
        }

        /// <summary>A new desktop project, its file filled, then synchronized onto the handheld from the list.</summary>
        private ProjectViewModel NewProjectOnBothSides(string prefix, Action<ProjectStorage> fill)
        {
            // The list is reloaded before creating so the create command acts on a loaded list. It
            // is reloaded again after, and the project is looked up anew by name, so its storage
            // location is read from disk.
            _program.ReloadProjects(_list);
            var name = _program.NewProject(_list, prefix).ItemName;
            _program.ReloadProjects(_list);
            var project = _list.Items.Single(item => item.ItemName == name);
            Assert.Equal(SynchableItemStorageLocation.Desktop, project.StorageLocation);
            // Single fails unless exactly one file under the projects folder bears the name. The
            // fill runs before the sync, so the handheld receives the filled file.
            Edit(Directory.GetFiles(_program.Projects, name + ".jam", SearchOption.AllDirectories).Single(), fill);
            Sync(project);
            Assert.Equal(SynchableItemStorageLocation.Both, project.StorageLocation);
            return project;
        }

        private void Sync(ProjectViewModel project)
        {
            // The failure message gives the project's sync and load states, showing why the
            // command could not run.
            Assert.True(_program.Ui(() => _list.SyncItemCommand.CanExecute(project)), project.SyncState + " " + project.LoadState);
            _program.Ui(() => _list.SyncItemCommand.Execute(project));
            // The states are set before the sync's last check of both sides' files, which ends with the manager's flag.
            _program.WaitFor(() => project.SyncState == SynchableItemSyncState.Synchronized && project.LoadState == SynchableItemLoadState.Loaded
                && !_list.SyncManager.IsCurrentlySynching, "the sync");
        }

        private static void Edit(string projectFile, Action<ProjectStorage> edit)
        {
            // The using block disposes the project after the action, even when the action throws,
            // so each edit leaves the file closed.
            using (var project = new SqlCeProject(projectFile))
            {
                project.Open();
                edit(project.Storage);
            }
        }

        private string OnHandheld(ProjectViewModel project, string extension)
        {
            // Single requires exactly one file under the handheld's Files folder with the
            // project's name and this extension.
            return Directory.GetFiles(Path.Combine(_handheld, "Files"), project.ItemName + "." + extension, SearchOption.AllDirectories).Single();
        }

        [Fact]
        public void A_desktop_project_is_synchronized_onto_the_handheld()
        {
            var project = NewProjectOnBothSides("Field H ", storage => { });

            Assert.Equal(SynchableItemSyncState.Synchronized, project.SyncState);
            // The handheld's project file path must contain the project's id as text.
            Assert.Contains(project.ItemId.ToString(), OnHandheld(project, "jam"));
        }

        [Fact]
        public void A_project_only_on_the_handheld_is_brought_back_to_the_desktop_and_synchronizes_again()
        {
            var project = NewProjectOnBothSides("Field M ", storage => { });
            // Deleting the desktop project's whole folder leaves the project only on the handheld,
            // so after the reload its location reads Mobile.
            Directory.Delete(Path.GetDirectoryName(Directory.GetFiles(_program.Projects, project.ItemName + ".jam", SearchOption.AllDirectories).Single()), true);
            _program.ReloadProjects(_list);
            project = _list.Items.Single(item => item.ItemName == project.ItemName);
            Assert.Equal(SynchableItemStorageLocation.Mobile, project.StorageLocation);

            Sync(project);

            Assert.Equal(SynchableItemStorageLocation.Both, project.StorageLocation);
        }

        /// <summary>The catalog sync's two copies, as its sync calls them past the licence check.</summary>
        private sealed class CatalogCopies : CatalogSynchronizationManager
        {
            /// <summary>
            /// Passes the desktop folder and the device to the base, with the handheld catalog
            /// folder from Locations.
            /// </summary>
            public CatalogCopies(string desktop, IMobileDevice device) : base(desktop, Locations.MobileCatalogs, device, null, null)
            {
            }

            /// <summary>
            /// Expose the base's protected one-way copies, so each direction can be called alone.
            /// </summary>
            public void FromHandheld(CatalogViewModel catalog) { SyncMobileToDesktop(catalog); }

            public void ToHandheld(CatalogViewModel catalog) { SyncDesktopToMobile(catalog); }
        }

        [Fact]
        public void A_catalog_copy_that_fails_either_way_is_left_in_error()
        {
            var device = App.Kernel.Get<IMobileDevice>();
            _program.WaitFor(() => device.DeviceAvailable, "the handheld");
            // A new, empty desktop catalog folder, so the catalog's file exists on neither side.
            var copies = new CatalogCopies(Path.Combine(DesktopProgram.Root, "catalogs-" + Guid.NewGuid().ToString("N").Substring(0, 6)), device);
            // A catalog whose file is on neither side.
            Action<Action<CatalogViewModel>> copy = sync =>
            {
                var catalog = new CatalogViewModel(Guid.NewGuid()) { ItemName = "Gone", LoadState = SynchableItemLoadState.Synchronizing };
                sync(catalog);
                // Each direction must catch its failure and set Error with this message, rather
                // than throw out of the call.
                Assert.Equal(SynchableItemLoadState.Error, catalog.LoadState);
                Assert.Equal("An error occurred while attempting to synchronize.", catalog.ErrorStatus);
            };

            copy(copies.FromHandheld);
            copy(copies.ToHandheld);
            device.Detach();
        }

        [Fact]
        public void A_part_edited_on_both_sides_prompts_once_and_the_handhelds_value_is_kept_on_both()
        {
            Key oak = null;
            var project = NewProjectOnBothSides("Field C ", storage =>
            {
                // One point feature with a "Species" attribute; oak keeps its key, which finds the
                // same attribute in either copy of the file.
                var trees = new SpatialFeatureType("Trees", ESRI.ArcGIS.Mobile.Geometries.GeometryType.Point, Guid.NewGuid());
                storage.Add(trees);
                var tree = new SpatialFeature(trees, Key.Empty, new ESRI.ArcGIS.Mobile.Geometries.Point(-9016878, 5169235));
                oak = storage.Add(tree);
                storage.Add(tree, new StringAttribute("Species", "Chene"));
            });
            var desktopFile = Directory.GetFiles(_program.Projects, project.ItemName + ".jam", SearchOption.AllDirectories).Single();
            Action<string, string> setSpecies = (file, species) => Edit(file, storage =>
            {
                var attribute = storage.GetAttributeByName<StringAttribute>(oak, "Species");
                attribute.SetValue(species, false);
                storage.Modify(attribute);
            });
            // The two files get different values for the same attribute, which makes the conflict.
            setSpecies(desktopFile, "Chene rouge");
            setSpecies(OnHandheld(project, "jam"), "Chene blanc");
            // The handheld stamps its edit in the project's info file.
            var serializer = new XmlSerializer<ProjectInfo>();
            var info = serializer.Deserialize(OnHandheld(project, "info"));
            info.LastEditedDate = info.LastEditedDate.AddMinutes(1);
            info.Serialize(serializer, OnHandheld(project, "info"));
            // The reload makes the list read the changed info file before the sync.
            _program.ReloadProjects(_list);
            project = _list.Items.Single(item => item.ItemName == project.ItemName);

            var prompts = new List<string>();
            // Records the text of each conflict window as it loads. A class handler stays
            // registered for every later window of that type.
            EventManager.RegisterClassHandler(typeof(SyncConflictResolutionSelectionWindow), FrameworkElement.LoadedEvent, new RoutedEventHandler((sender, e) =>
                prompts.Add(((TextBlockViewModel)((FrameworkElement)sender).DataContext).Text)));
            // Queues a click on the button that keeps the handheld's value, for the next window of
            // this type.
            _program.Answer<SyncConflictResolutionSelectionWindow>("AcceptMobileChangeButton");
            Sync(project);

            // One prompt for the one attribute that differs.
            Assert.Single(prompts);
            Assert.Contains("Mobile \"Species\" Attribute Value: Chene blanc", prompts[0]);
            Assert.Contains("Desktop \"Species\" Attribute Value: Chene rouge", prompts[0]);
            // Both files are opened after the sync, and each must hold the handheld's value.
            foreach (var file in new[] { desktopFile, OnHandheld(project, "jam") })
                Edit(file, storage => Assert.Equal("Chene blanc", storage.GetAttributeByName<StringAttribute>(oak, "Species").Value));
        }
    }
}
