using System;
using System.Devices;
using System.IO;
using System.Linq;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;
using Xunit;

namespace SELVEREN.Aspect.Desktop.Tests
{
    /// <summary>
    /// D7: the project list with the simulated handheld plugged in: a desktop project is
    /// synchronized onto the handheld.
    /// </summary>
    [Collection("Desktop program")]
    public class HandheldSyncTests : IDisposable
    {
        private readonly DesktopProgram _program = DesktopProgram.Instance;
        private readonly string _handheld = Path.Combine(DesktopProgram.Root, "handheld-" + Guid.NewGuid().ToString("N").Substring(0, 6));
        private readonly ProjectListViewModel _list;

        public HandheldSyncTests()
        {
            RemoteDeviceManager.ConnectSimulatedDevice(_handheld);
            _list = _program.Ui(() => new ViewModelLocator().ProjectList);
            _program.WaitFor(() => _list.DevicePresent, "the handheld");
        }

        public void Dispose()
        {
            RemoteDeviceManager.DisconnectSimulatedDevice();
            _program.Ui(_list.Cleanup);
        }

        private void Reload()
        {
            _program.Ui(() => Messenger.Default.Send<NotificationMessage, ProjectListViewModel>(new NotificationMessage(Notifications.Reload)));
            _program.WaitFor(() => _list.SynchableItemListState == SynchableItemListState.ItemsLoaded || _list.SynchableItemListState == SynchableItemListState.NoItemsFound, "the project list");
            _program.WaitFor(() => _list.Items.All(item => item.LoadState != SynchableItemLoadState.Loading), "the projects' states");
        }

        [Fact]
        public void A_desktop_project_is_synchronized_onto_the_handheld()
        {
            Reload();
            var name = "Field H " + Guid.NewGuid().ToString("N").Substring(0, 6);
            _program.Ui(() =>
            {
                _list.PageCommands.Single(command => command.CommandLabel == "Create New Project").Command.Execute(null);
                var info = _list.EditingItemInfoViewModel;
                info.ItemName = name;
                info.Location = "North field";
                info.CreatedBy = "J. Doe";
                _list.CommitItemInfoEditCommand.Execute(null);
            });
            Reload();
            var project = _list.Items.Single(item => item.ItemName == name);
            Assert.Equal(SynchableItemStorageLocation.Desktop, project.StorageLocation);

            Assert.True(_program.Ui(() => _list.SyncItemCommand.CanExecute(project)), project.SyncState + " " + project.LoadState);
            _program.Ui(() => _list.SyncItemCommand.Execute(project));
            _program.WaitFor(() => project.StorageLocation == SynchableItemStorageLocation.Both && project.LoadState == SynchableItemLoadState.Loaded, "the sync");

            Assert.Equal(SynchableItemSyncState.Synchronized, project.SyncState);
            var onHandheld = Directory.GetFiles(Path.Combine(_handheld, "Files"), name + ".jam", SearchOption.AllDirectories);
            Assert.Single(onHandheld);
            Assert.Contains(project.ItemId.ToString(), onHandheld[0]);
        }
    }
}
