/*
 * Shows the project list and keeps it in sync with a mobile device through a
 * ProjectSynchronizationManager built from the desktop and mobile project directories. Each
 * project has a BaseMapViewModel stored in a dictionary. The dictionary is rebuilt when the
 * project source reloads and extended when a project is created. While any basemap copy is
 * running, delete, edit, open, sync, create and navigation are all blocked. Messenger
 * notifications start the project search on Reload and move the sync manager's desktop directory
 * on UpdateLocation. Opening a project loads it with its catalog into a modal window and unloads
 * both when the window closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using GalaSoft.MvvmLight.Messaging;
using SELVEREN.Aspect.Desktop.Messages;
using SELVEREN.Aspect.Desktop.ViewResources;
using SELVEREN.Aspect.Desktop.Synchronization;
using SELVEREN.Aspect.Desktop.Views;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Licensing;
using SELVEREN.Common.Logging;
using SELVEREN.MobileBridge.MobileDevice;
using Ninject;
using Ninject.Parameters;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using Resources = SELVEREN.Aspect.Properties.Resources;

    public class ProjectListViewModel : SynchableListViewModel<ProjectViewModel, ProjectInfo, ProjectInfoViewModel>
    {
        /// <summary>
        /// Keyed by ProjectViewModel instance. IsBasemapSynching scans every value in it, so
        /// entries must be cleared whenever the item list is rebuilt.
        /// </summary>
        private readonly Dictionary<ProjectViewModel, BaseMapViewModel> _basemapViewModels = new Dictionary<ProjectViewModel, BaseMapViewModel>();
        /// <summary>
        /// Read once during construction, so it holds whichever window was the main window at that
        /// moment.
        /// </summary>
        private readonly Window _parentWindow = Application.Current.MainWindow;
        private readonly LicenseProvider<AspectLicense> _licenseProvider;
        private readonly IMobileDevice _mobileDevice;
        private ICommand _syncBasemapCommand;

        /// <summary>
        /// The sync manager starts with the desktop projects path in effect at construction.
        /// UpdateLocation notifications replace that path later.
        /// </summary>
        public ProjectListViewModel(IMobileDevice mobileDevice, [Named("Volume")]LicenseProvider<AspectLicense> licenseProvider)
            : base(mobileDevice, new ProjectSynchronizationManager(Locations.DesktopProjects, Locations.MobileProjects, mobileDevice))
        {
            if (mobileDevice == null)
                throw new ArgumentNullException("mobileDevice");

            if (licenseProvider == null)
                throw new ArgumentNullException("licenseProvider");

            _mobileDevice = mobileDevice;
            _licenseProvider = licenseProvider;

            var pageCommand = new PageCommand
                                  {
                                      Command = new RelayCommand(CreateNewProject, CanCreateNewProject),
                                      CommandLabel = "Create New Project",
                                     CommandDescription = "Opens the properties view to create a new project.",
                                      CommandImage = ViewIconHelper.GetIcon("New-Project")

                                  };
            AddPageCommand(pageCommand);

            // We are subscribing this viewmodel to the reload notification because we cannot guarantee if the viewmodel
            // will be instantiated before or after the notification is fired.
            Messenger.Default.Register<NotificationMessage>(this, HandleNotificationMessage);
        }

        public ICommand SynchronizeBasemapCommand
        {
            // Created on first access and reused afterwards.
            get { return _syncBasemapCommand ?? (_syncBasemapCommand = new RelayCommand<ProjectViewModel>(SynchronizeBasemap, CanSynchronizeBasemap)); }
        }

        public override void Cleanup()
        {
            // Detaches the device before base cleanup runs.
            if (_mobileDevice != null)
                _mobileDevice.Detach();

            base.Cleanup();
        }

        protected override bool CanCancelItemInfoEdit(ProjectInfoViewModel itemInfoViewModel)
        {
            return true;
        }

        /// <summary>
        /// Returns false when there is no edit model, or when an existing project has the same
        /// name, location, creator, notes and job number. Otherwise it requires the indexer to
        /// report no error for ItemName, Location and CreatedBy. For example, an edit that changes
        /// only Notes, with those three fields valid, can be saved.
        /// </summary>
        protected override bool CanCommitItemInfoEdit(ProjectViewModel catalogViewModel, ProjectInfoViewModel catalogInfoViewModel)
        {
            // Veryfy that we actually have something to save here. If the project info is 
            // null then we probably navigated here after saving one.
            if (catalogInfoViewModel == null)
                return false;

            // If nothing is changed, then we can't save either
            if (catalogViewModel != null && catalogInfoViewModel.ItemName == catalogViewModel.ItemName
                && catalogInfoViewModel.Location == catalogViewModel.Location
                && catalogInfoViewModel.CreatedBy == catalogViewModel.CreatedBy
                && catalogInfoViewModel.Notes == catalogViewModel.Notes
                && catalogInfoViewModel.JobNumber == catalogViewModel.JobNumber)
                return false;

            // No Errors
            return
                catalogInfoViewModel["ItemName"] == null &&
                catalogInfoViewModel["Location"] == null &&
                catalogInfoViewModel["CreatedBy"] == null;
        }

        protected override bool CanDeleteItem(ProjectViewModel itemViewModel)
        {
            // This and the four overrides after it block the action whenever any basemap copy is
            // running.
            return !IsBasemapSynching() && base.CanDeleteItem(itemViewModel);
        }

        protected override bool CanEditItemInfo(ProjectViewModel itemViewModel)
        {
            return !IsBasemapSynching() && base.CanEditItemInfo(itemViewModel);
        }

        protected override bool CanOpenItem(ProjectViewModel itemViewModel)
        {
            return !IsBasemapSynching() && base.CanOpenItem(itemViewModel);
        }

        protected override bool CanSyncItem(ProjectViewModel itemViewModel)
        {
            return !IsBasemapSynching() && base.CanSyncItem(itemViewModel);
        }

        public override bool CanNavigateAway()
        {
            return !IsBasemapSynching() && base.CanNavigateAway();
        }

        protected override void CommitItemInfoEdit(ProjectViewModel catalogViewModel, ProjectInfoViewModel catalogInfoViewModel)
        {
            // A null item view model means the edit form is creating a project, not updating one.
            if (catalogViewModel == null)
            {
                // When creating a new one based on the catalog model
                var info = ProjectInfo.New();
                info.Name = catalogInfoViewModel.ItemName;
                info.Location = catalogInfoViewModel.Location;
                info.CreatedBy = catalogInfoViewModel.CreatedBy;
                info.Notes = catalogInfoViewModel.Notes;
                info.JobNumber = catalogInfoViewModel.JobNumber;

                // CreateNewItem can return null, and both checks below skip that case.
                ProjectViewModel projectViewModel = SyncManager.CreateNewItem(info);

                // With no device attached there is nothing to compare against, so the new project
                // is marked Synchronized. A null result is skipped here and by the check that
                // follows.
                if (projectViewModel != null && !MobileDevice.DeviceAvailable)
                {
                    projectViewModel.SyncState = SynchableItemSyncState.Synchronized;
                }
                if (projectViewModel != null)
                {
                    Items.Add(projectViewModel);
                    // Dictionary.Add throws if this instance is already a key.
                    _basemapViewModels.Add(projectViewModel, new BaseMapViewModel(projectViewModel.ItemId, _mobileDevice, _licenseProvider));

                    // We must set the previous state because the new items could be different depending on if its empty or not.
                    PreviousListState = SynchableItemListState.ItemsLoaded;
                }

            }
            else
            {
                // Rebuilds the info under the existing ItemId and carries CreationDate over from
                // the edit model, so updating keeps the project's identity and date.
                var info = new ProjectInfo(catalogViewModel.ItemId)
                {
                    Name = catalogInfoViewModel.ItemName,
                    Location = catalogInfoViewModel.Location,
                    CreatedBy = catalogInfoViewModel.CreatedBy,
                    Notes = catalogInfoViewModel.Notes,
                    JobNumber = catalogInfoViewModel.JobNumber,
                    CreationDate = catalogInfoViewModel.CreationDate
                };

                SyncManager.UpdateItemInfo(info, catalogViewModel);
            }

            CancelItemInfoEdit(null);
        }

        protected override void DeleteItem(ProjectViewModel projectViewModel)
        {
            // The dialog is owned by the main window and reports both a confirmation and a storage
            // location choice.
            var deletionConfirmationView = new ProjectDeletionConfirmation(projectViewModel.StorageLocation) { Owner = _parentWindow };
            bool? result = deletionConfirmationView.ShowDialog();
            SynchableItemStorageLocation locationChoice = deletionConfirmationView.DeletionChoice;

            // Only an explicit true deletes. A result of false or null keeps the project.
            if (result != true)
            {
                // If this wasn't confirmed keep the project
                return;
            }

            // Attempt to delete the project
            SyncManager.DeleteItem(projectViewModel, locationChoice);
        }

        protected override ProjectInfoViewModel GetItemInfoViewModel(ProjectViewModel projectViewModel)
        {
            // Passes DoesProjectWithNameExist as a delegate so the edit model can check names
            // against the sync manager.
            return new ProjectInfoViewModel(SyncManager.DoesProjectWithNameExist, projectViewModel.ItemName, projectViewModel.Location,
                                            projectViewModel.CreatedBy, projectViewModel.JobNumber, projectViewModel.Notes,
                                            projectViewModel.CreationDate);
        }

        /// <summary>
        /// Both managers come from the kernel, not from this class. The finally block always
        /// unloads them and restarts the sync check for the item, even after an error or when the
        /// window closes.
        /// </summary>
        protected override void OpenItem(ProjectViewModel catalogViewModel)
        {
            // Change to the project manager.
            ProjectManager projectManager = App.Kernel.Get<ProjectManager>();
            CatalogManager catalogManager = App.Kernel.Get<CatalogManager>();

            try
            {
                _parentWindow.Cursor = Cursors.Wait;
                IDataContainer<ProjectStorage> project = ProjectFactory.GetProject(catalogViewModel.ItemInfo, StorageEngine.SqlCE);
                projectManager.LoadProject(project);

                var view = new ProjectViewWindow { Title = Resources.ProductName + " - " + catalogViewModel.ItemName };
                // Free licenses only use the default catalog.
                var license = _licenseProvider.GetStoredLicense();
                if(license != null && license.ProductLevel == AspectProductLevel.Free)
                {
                    // Restricts a Free license to the catalog named
                    // LoadingViewModel.DefaultCatalogName. The filter is set on the manager from
                    // the kernel and is not reset here.
                    catalogManager.CatalogFilter = info => info.Name.Equals(LoadingViewModel.DefaultCatalogName);
                }

                catalogManager.RefreshCatalogs();
                int total = catalogManager.UsableCatalogs.Count;
                int existingTotal = catalogManager.ExistingCatalogs.Count;
                // Usable catalogs are counted after the filter. For example, 5 existing and 3
                // usable produces a prompt saying 2 of the 5 are not updated.
                if (total != existingTotal)
                {
                    int difference = existingTotal - total;
                    var message = String.Format("{0} of the {1} existing {2} catalogs are not updated and will not show in the {2} browser. Update the {2} catalogs in the {2} catalog management section to use them.",
                                                difference, existingTotal, Resources.MapObjectIdentifierLower);
                    Prompter.ShowOkPrompt(message);
                }

                // The Loaded handler hides the main window only once the project window is up.
                // ShowDialog then blocks until that window closes.
                view.Loaded += ProjectViewWindowLoaded;
                view.ShowDialog();
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to open the project.");
                ErrorLogger.Error(ex.Message, ex);
            }
            finally
            {
                // Unload the project and catalog and check the synchronization state of the project.
                projectManager.UnloadCurrentProject();
                catalogManager.UnloadCurrentCatalog();
                SyncManager.StartSynchronizationCheck(catalogViewModel);

                // Only a window that is still loaded is shown again. InvalidOperationException
                // from Show is swallowed.
                if (_parentWindow.IsLoaded)
                {
                    try
                    {
                        // The window may have been closed while still loading so we have to take care of it.
                        _parentWindow.Show();
                        _parentWindow.Cursor = Cursors.Arrow;
                    }
                    catch (InvalidOperationException)
                    {
                        // It's okay to catch this exception, but we still have to clean up this instance of the parent window, so it gets pulled out of memory and we can load a
                        // fresh instance.
                    }
                }
            }
        }

        protected override void ReloadProjectsSource(IEnumerable<ProjectViewModel> projectViewModels)
        {
            base.ReloadProjectsSource(projectViewModels);
            // Cleared after the base call, and left empty when the source is null.
            _basemapViewModels.Clear();

            if (projectViewModels == null)
                return;
            
            foreach (ProjectViewModel projectViewModel in projectViewModels)
            {
                // Basemap Settings
                _basemapViewModels.Add(projectViewModel, new BaseMapViewModel(projectViewModel.ItemId, _mobileDevice, _licenseProvider, null));
            }
        }

        private bool CanCreateNewProject()
        {
            // Blocked during any update, item sync or basemap copy. Otherwise allowed only when
            // the list is loaded or known to be empty.
            if (SyncManager.IsCurrentlyUpdating || SyncManager.IsCurrentlySynching || IsBasemapSynching())
                return false;

            return SynchableItemListState == SynchableItemListState.ItemsLoaded ||
                   SynchableItemListState == SynchableItemListState.NoItemsFound;
        }

        private bool CanSynchronizeBasemap(ProjectViewModel projectViewModel)
        {
            if (SyncManager.IsCurrentlyUpdating || SyncManager.IsCurrentlySynching)
                return false;

            // Desktop-only projects are never offered a basemap copy. A project also needs a
            // dictionary entry whose command can execute.
            if (projectViewModel.StorageLocation == SynchableItemStorageLocation.Desktop)
                return false;

            return (_basemapViewModels.ContainsKey(projectViewModel)) && (_basemapViewModels[projectViewModel].SynchronizeBaseMapCommand.CanExecute(null));
        }

        private void CreateNewProject()
        {
            // Starts from blank fields stamped with the current time.
            var model = new ProjectInfoViewModel(SyncManager.DoesProjectWithNameExist, string.Empty, string.Empty, string.Empty,
                                                 string.Empty, string.Empty, DateTime.Now);
            EditingItemInfoViewModel = model;

            // We need to make sure we set where we're coming from to go back to the right spot when we're done editing
            PreviousListState = SynchableItemListState;

            CommitLabel = "Create";
            SynchableItemListState = SynchableItemListState.ItemInfoView;
        }

        private void HandleNotificationMessage(NotificationMessage message)
        {
            // Reload and UpdateLocation are checked separately, so one message is tested against
            // both values.
            if (message.Notification == Notifications.Reload)
            {
                StartSearchForProjects();
            }

            if (message.Notification == Notifications.UpdateLocation)
            {
                SyncManager.DesktopItemsDirectory = Locations.DesktopProjects;
                return;
            }
        }

        private bool IsBasemapSynching()
        {
            // Entries with a null value are ignored.
            return _basemapViewModels.Any(vm => vm.Value != null && vm.Value.SyncInProgress);
        }

        /// <summary>
        /// Resets the item's load state and progress, then unsubscribes both handlers. That way the
        /// next copy, which subscribes again, does not receive each event twice.
        /// </summary>
        private void OnBasemapSynchronizationComplete(object sender, EventArgs e)
        {
            if (sender is BaseMapViewModel)
            {
                var viewModel = (BaseMapViewModel)sender;
                ProjectViewModel catalogViewModel = FindItemViewModel(viewModel.ProjectId);
                // Reset the item load state back to Loaded when the basemap view model finishes.
                if (catalogViewModel != null)
                {
                    catalogViewModel.LoadState = SynchableItemLoadState.Loaded;
                }

                // The progress bar needs a reset.
                viewModel.ProgressPercent = 0;
                viewModel.PropertyChanged -= OnBasemapViewModelPropertyChanged;
                viewModel.SynchronizationComplete -= OnBasemapSynchronizationComplete;
            }
        }

        // Handles the basemap determinate progress.
        private void OnBasemapViewModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only ProgressPercent changes from a BaseMapViewModel are forwarded to the matching
            // list item.
            if (!"ProgressPercent".Equals(e.PropertyName) || !(sender is BaseMapViewModel))
                return;

            BaseMapViewModel viewModel = (BaseMapViewModel)sender;
            Guid projectId = viewModel.ProjectId;
            ProjectViewModel catalogViewModel = FindItemViewModel(projectId);

            if (catalogViewModel != null)
            {
                catalogViewModel.ProgressPercent = viewModel.ProgressPercent;
            }
        }

        private void ProjectViewWindowLoaded(object sender, RoutedEventArgs e)
        {
            // Set the cursor back to normal and hide the window.
            _parentWindow.Cursor = Cursors.Arrow;
            _parentWindow.Hide();
        }

        private void SynchronizeBasemap(ProjectViewModel projectViewModel)
        {
            // Projects with no basemap view model are ignored.
            if (_basemapViewModels.ContainsKey(projectViewModel))
            {
                // Must set the LoadState to Synchronizing here since the 255 basemap tiles take too long to zip.
                projectViewModel.LoadState = SynchableItemLoadState.Synchronizing;
                projectViewModel.BusyStatus = "Copying basemap to handheld...";
                // Both handlers are attached before Execute so that progress and completion from
                // the copy are not missed.
                _basemapViewModels[projectViewModel].PropertyChanged += OnBasemapViewModelPropertyChanged;
                _basemapViewModels[projectViewModel].SynchronizationComplete += OnBasemapSynchronizationComplete;
                _basemapViewModels[projectViewModel].SynchronizeBaseMapCommand.Execute(null);
            }
        }
    }
}
