namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.IO;
    using System.Windows;
    using System.Windows.Input;
    using GalaSoft.MvvmLight.Command;
    using GalaSoft.MvvmLight.Messaging;
    using SELVEREN.Aspect.Desktop.Messages;
    using SELVEREN.Aspect.Desktop.Synchronization;
    using SELVEREN.Aspect.Desktop.Views;
    using SELVEREN.Aspect.Features.Catalog;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Data;
    using SELVEREN.Common.Logging;
    using SELVEREN.MobileBridge.MobileDevice;
    using Ninject;
    using SELVEREN.Aspect.Desktop.ViewResources;
    using SELVEREN.Common.Licensing;

    /// <summary>
    /// Keeps the list of catalogs in step with a handheld device and gates catalog creation on the
    /// stored license level.
    /// </summary>
    public class CatalogListViewModel : SynchableListViewModel<CatalogViewModel, CatalogInfo, CatalogInfoViewModel>
    {
        private readonly IMobileDevice _mobileDevice;
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        /// <summary>
        /// Captured once at construction, so later dialogs and the hide/show around opening a
        /// catalog always act on the window that was main at that moment.
        /// </summary>
        private readonly Window _parentWindow = Application.Current.MainWindow;

        /// <summary>
        /// The sync manager is built here from the catalog folders, the device and both license
        /// providers, before the null checks below run.
        /// </summary>
        public CatalogListViewModel(IMobileDevice mobileDevice, [Named("Volume")] LicenseProvider<AspectLicense> licenseProvider, [Named("WindowsMobile")] LicenseProvider<AspectLicense> mobileLicenseProvider) : base(mobileDevice, new CatalogSynchronizationManager(Locations.DesktopCatalogs, Locations.MobileCatalogs, mobileDevice, licenseProvider, mobileLicenseProvider))
        {
            if (mobileDevice == null)
            {
                throw new ArgumentNullException("mobileDevice");
            }

            if (licenseProvider == null)
            {
                throw new ArgumentNullException("licenseProvider");
            }

            _mobileDevice = mobileDevice;
            _licenseProvider = licenseProvider;

            //Adds a command to create a new parts catalog
            var createNewCatalogCommand = new PageCommand
            {
                Command = new RelayCommand(CreateNewCatalog, CanCreateNewCatalog),
                CommandLabel = "Create New Empty " + Properties.Resources.MapObjectIdentifier + " Catalog",
                CommandDescription = "Opens the properties view to create a new " + Properties.Resources.MapObjectIdentifierPluralLower + " catalog.",
                CommandImage = ViewIconHelper.GetIcon("New-Project")
            };

            AddPageCommand(createNewCatalogCommand);

            // Registers with the shared default messenger, so this instance receives every Reload
            // and UpdateLocation broadcast until unregistered.
            Messenger.Default.Register<NotificationMessage>(this, HandleNotificationMessage);
        }

        private void HandleNotificationMessage(NotificationMessage message)
        {
            if (message.Notification == Notifications.Reload)
            {
                StartSearchForProjects();
            }
            if (message.Notification == Notifications.UpdateLocation)
            {
                // Points syncing at the current desktop catalogs folder after the location setting
                // changes; items already listed are not reloaded here.
                SyncManager.DesktopItemsDirectory = Locations.DesktopCatalogs;
            }
        }

        public override void Cleanup()
        {
            if (_mobileDevice != null)
            {
                _mobileDevice.Detach();
            }

            base.Cleanup();
        }

        protected override bool CanCancelItemInfoEdit(CatalogInfoViewModel itemInfoViewModel)
        {
            // With nothing being edited, cancel is allowed; otherwise it is blocked while an
            // import runs.
            return itemInfoViewModel == null ? true : !itemInfoViewModel.IsImporting;
        }

        protected override bool CanCommitItemInfoEdit(CatalogViewModel catalogViewModel, CatalogInfoViewModel catalogInfoViewModel)
        {
            //This is a test to prevent an unknown request
            if (catalogInfoViewModel == null)
            {
                return false;
            }

            //Test to see if the new name and current name match
            if (catalogViewModel != null && catalogInfoViewModel.ItemName == catalogViewModel.ItemName && catalogInfoViewModel.CreatedBy == catalogViewModel.CreatedBy)
            {
                // Unchanged name and author count as nothing to commit, so the commit command
                // stays disabled.
                return false;
            }

            //Test to prevent updating name while there is an import running
            if (catalogInfoViewModel.IsImporting)
            {
                return false;
            }

            //Test to see if there are no errors against the edited name
            return catalogInfoViewModel["ItemName"] == null && catalogInfoViewModel["CreatedBy"] == null;
        }

        protected override void CommitItemInfoEdit(CatalogViewModel catalogViewModel, CatalogInfoViewModel catalogInfoViewModel)
        {
            //When the ProjectViewModel is null, it means that this is a new catalog and we need to create it
            if (catalogViewModel == null)
            {
                // A null view model means a new catalog, so a fresh info with a new id is created
                // rather than an existing one renamed.
                var newCatalogInfo = CatalogInfo.New();
                newCatalogInfo.Name = catalogInfoViewModel.ItemName;
                newCatalogInfo.CreatedBy = catalogInfoViewModel.CreatedBy;

                var newCatalog = SyncManager.CreateNewItem(newCatalogInfo);
                // if there is no device present, we can set the catalog synced because we don't worry about
                // keeping it in sync with a device.
                if (newCatalog != null && !MobileDevice.DeviceAvailable)
                {
                    // Only set when an item was created; a null result is skipped here and
                    // handled by the null check below.
                    newCatalog.SyncState = SynchableItemSyncState.Synchronized;
                }

                if (newCatalog != null)
                {
                    Items.Add(newCatalog);
                    PreviousListState = SynchableItemListState.ItemsLoaded;
                }

                if (!string.IsNullOrEmpty(catalogInfoViewModel.ImportFolder) && Directory.Exists(catalogInfoViewModel.ImportFolder))
                {
                    // With an import folder the edit stays open until PartImportCompleteAction
                    // closes it; otherwise it closes right away.
                    catalogInfoViewModel.StartImport(PartImportCompleteAction, newCatalogInfo.Id);
                }
                else
                {
                    var catalogManager = App.Kernel.Get<CatalogManager>();
                    catalogManager.RefreshCatalogs();

                    CancelItemInfoEdit(null);
                }
            }
            else
            {
                CatalogInfo updatedCatalogInfo = new CatalogInfo(catalogViewModel.ItemId) { Name = catalogInfoViewModel.ItemName, CreatedBy = catalogInfoViewModel.CreatedBy };
                SyncManager.UpdateItemInfo(updatedCatalogInfo, catalogViewModel);
                CancelItemInfoEdit(null);
            }
        }

        protected override void DeleteItem(CatalogViewModel catalogViewModel)
        {
            var deletionConfirmationWindow = new ProjectDeletionConfirmation(catalogViewModel.StorageLocation) { Owner = _parentWindow };
            bool? result = deletionConfirmationWindow.ShowDialog();
            // Read even when the dialog is cancelled; it is only used once the result is true.
            SynchableItemStorageLocation choice = deletionConfirmationWindow.DeletionChoice;

            //If the user chose to cancel the delete operation, return out of this function
            if (result == null || result == false)
            {
                return;
            }

            SyncManager.DeleteItem(catalogViewModel, choice);

            // DeleteItem reports failure through ErrorStatus rather than an exception, so an error
            // only refreshes this one entry.
            if (string.IsNullOrEmpty(catalogViewModel.ErrorStatus))
            {
                var catalogManager = App.Kernel.Get<CatalogManager>();
                catalogManager.RefreshCatalogs();
            }
            else
            {
                RefreshItem(catalogViewModel);
            }
        }

        protected override CatalogInfoViewModel GetItemInfoViewModel(CatalogViewModel catalogViewModel)
        {
            return new CatalogInfoViewModel(SyncManager.DoesProjectWithNameExist, catalogViewModel.ItemName, catalogViewModel.CreatedBy);
        }

        protected override void OpenItem(CatalogViewModel catalogViewModel)
        {
            var catalogManager = App.Kernel.Get<CatalogManager>();
            // Refreshed before loading so the catalog manager knows the catalog being opened.
            catalogManager.RefreshCatalogs();

            try
            {
                _parentWindow.Cursor = Cursors.Wait;
                IDataContainer<CatalogStorage> container = CatalogFactory.GetCatalog(catalogViewModel.ItemInfo, StorageEngine.SqlServerCompact);

                catalogManager.LoadPartCatalog(container);

                var partsEditorWindow = new PartsEditWindow();
                partsEditorWindow.Loaded += ProjectViewWindowLoaded;
                // Blocks until the editor closes; the Loaded handler hides the main window
                // meanwhile.
                partsEditorWindow.ShowDialog();
            }
            catch (Exception e)
            {
                MessageBox.Show("An error occurred while attempting to open the catalog.");
                ErrorLogger.Error(e.Message, e);
            }
            finally
            {
                // unload the current catalog since we didn't use the using statement
                catalogManager.UnloadCurrentCatalog();

                // Runs after every open, even a failed one, because edits may have left the
                // catalog out of sync with the device.
                SyncManager.StartSynchronizationCheck(catalogViewModel);

                if (_parentWindow.IsLoaded)
                {
                    try
                    {
                        // Show can throw InvalidOperationException while the main window is
                        // closing, and that is ignored.
                        _parentWindow.Show();
                        _parentWindow.Cursor = Cursors.Arrow;
                    }
                    catch (InvalidOperationException)
                    {
                    }
                }
            }
        }

        private bool CanCreateNewCatalog()
        {
            if (SyncManager.IsCurrentlyUpdating || SyncManager.IsCurrentlySynching)
            {
                return false;
            }

            // Get the current license level
            var license = _licenseProvider.GetStoredLicenseProvision();

            // only a valid desktop license skips the catalog limit
            if (license.LicenseState != LicenseState.Valid || license.License.ProductLevel != AspectProductLevel.Desktop)
            {
                // if there are at least 2 catalogs, only desktop/mobile and none levels may create another catalog
                if (Items.Count > 1 &&
                    (license.License.ProductLevel != AspectProductLevel.DesktopMobile &&       // desktop/mobile
                     license.License.ProductLevel != AspectProductLevel.None))
                {
                    return false;
                }
            }

            // only execute the command once the list has loaded
            return SynchableItemListState == SynchableItemListState.ItemsLoaded || SynchableItemListState == SynchableItemListState.NoItemsFound;
        }

        private void CreateNewCatalog()
        {
            var license = _licenseProvider.GetStoredLicense();
            // Check if the license is null or if they have a lite license
            if (license == null || license.ProductLevel == AspectProductLevel.None)
            {
                var window = new FreeVersionMessageWindow();
                window.ShowDialog();
            }
            else
            {
                EditingItemInfoViewModel = new CatalogInfoViewModel(SyncManager.DoesProjectWithNameExist, string.Empty, string.Empty) { IsNew = true };
                // Saved so that cancelling the edit can return the list to the state it was in.
                PreviousListState = SynchableItemListState;
                CommitLabel = "Create";
                SynchableItemListState = SynchableItemListState.ItemInfoView;
            }
        }

        /// <summary>
        /// This method is registered to be called when the import of all part folders is completed
        /// </summary>
        private void PartImportCompleteAction()
        {
            CancelItemInfoEdit(null);

            var catalogManager = App.Kernel.Get<CatalogManager>();
            catalogManager.RefreshCatalogs();
        }

        private void ProjectViewWindowLoaded(object sender, RoutedEventArgs e)
        {
            _parentWindow.Cursor = Cursors.Arrow;
            _parentWindow.Hide();
        }
    }
}
