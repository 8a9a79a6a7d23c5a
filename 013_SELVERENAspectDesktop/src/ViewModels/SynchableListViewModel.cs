/*
 * Generic list page for items that can be synchronized with a mobile device. It drives an
 * ItemSynchronizationManager and exposes the results as Items plus a SynchableItemListState that
 * the view switches on. A change in device availability starts a new search. The manager's
 * ItemsListChanged event reloads Items on the UI dispatcher, sets the state to ItemsLoaded or
 * NoItemsFound, and starts a synchronization check if one has not yet run. EditItemInfo saves the
 * current state and shows an editable info view model; derived classes supply commit and cancel
 * enablement, and the base restores the saved state on cancel. A half-second timer re-queries
 * command enablement, and shutdown confirmation is answered from CanNavigateAway.
 */
namespace SELVEREN.Aspect.Desktop.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;
    using System.Windows.Threading;

    using SELVEREN.Aspect.Desktop.Messages;
    using SELVEREN.Aspect.Desktop.Synchronization;
    using SELVEREN.Aspect.Features.Catalog;
    using SELVEREN.MobileBridge;
    using SELVEREN.MobileBridge.MobileDevice;

    using GalaSoft.MvvmLight;
    using GalaSoft.MvvmLight.Command;
    using GalaSoft.MvvmLight.Messaging;

    using Ninject;

    /// <summary>
    /// T is the row type that the manager lists and the commands receive, TU is the item info those
    /// rows wrap, and TV is the editable info model shown while the state is ItemInfoView.
    /// </summary>
    public abstract class SynchableListViewModel<T, TU, TV> : PageViewModel where T : SynchableListItemViewModel<TU>, new() where TU : SynchableItemInfo where TV : ItemInfoViewModel
    {
        protected readonly IMobileDevice MobileDevice;
        private readonly ItemSynchronizationManager<T, TU> _syncManager;
        private ObservableCollection<T> _items = new ObservableCollection<T>();
        /// <summary>
        /// Row whose info is being edited; EditItemInfo sets it, cancel clears it, and the commit
        /// hooks receive it together with the editing model.
        /// </summary>
        private T _activeItemViewModel;
        private ICommand _cancelProjectInfoCommand;
        private string _commitLabel;
        private ICommand _commitProjectInfoCommand;
        private ICommand _deleteProjectCommand;
        private DispatcherTimer _dispatcherTimer;
        private ICommand _editProjectCommand;
        private TV _editingItemInfoViewModel;
        private bool _isSearching;
        private ICommand _openProjectCommand;
        private ICommand _refreshProjectCommand;
        private ICommand _syncProjectCommand;
        private SynchableItemListState _synchableItemListState;
        private ICommand _updateProjectCommand;

        /// <summary>
        /// Passing true to the base shows the menu button. The constructor subscribes to device and
        /// manager events and starts the timer at once, so command states update from construction
        /// on; Cleanup stops only the timer.
        /// </summary>
        protected SynchableListViewModel(IMobileDevice mobileDevice, ItemSynchronizationManager<T, TU> syncManager)
            : base(true)
        {
            if (mobileDevice == null)
            {
                throw new ArgumentNullException("mobileDevice");
            }

            if (syncManager == null)
            {
                throw new ArgumentNullException("syncManager");
            }

            this.MobileDevice = mobileDevice;

            this._syncManager = syncManager;

            mobileDevice.DeviceAvailabilityChanged += this.OnMobileDeviceAvailabilityChanged;

            this._syncManager.ItemsListChanged += this.OnItemsListChanged;

            // Background priority keeps the 500 ms requery ticks behind input and rendering work.
            _dispatcherTimer = new DispatcherTimer(DispatcherPriority.Background) { Interval = new TimeSpan(0, 0, 0, 0, 500) };

            _dispatcherTimer.Tick += OnDispatcherTimerTick;

            _dispatcherTimer.Start();

            // No token is given, so any NotificationMessageAction<bool> sent on the default
            // messenger reaches the handler, which ignores every notification except
            // ConfirmShutdown.
            Messenger.Default.Register<NotificationMessageAction<bool>>(this, this.HandleNotificationMessageAction);
        }

        private void HandleNotificationMessageAction(NotificationMessageAction<bool> message)
        {
            if (message.Notification == Notifications.ConfirmShutdown)
            {
                // Replies with the negation of CanNavigateAway, so the reply is true while a sync,
                // an update or an info edit is in progress.
                message.Execute(!this.CanNavigateAway());
            }
        }

        public ICommand CancelItemInfoEditCommand
        {
            get
            {
                return this._cancelProjectInfoCommand
                       ?? (this._cancelProjectInfoCommand =
                           new RelayCommand<TV>(this.CancelItemInfoEdit, this.CanCancelItemInfoEdit));
            }
        }

        public ICommand CommitItemInfoEditCommand
        {
            get
            {
                // Parameterless: commit acts on the row and info model stored by EditItemInfo
                // rather than on a bound argument.
                return this._commitProjectInfoCommand
                       ?? (this._commitProjectInfoCommand =
                           new RelayCommand(this.CommitItemInfoEdit, this.CanCommitItemInfoEdit));
            }
        }

        public string CommitLabel
        {
            get
            {
                return this._commitLabel;
            }
            set
            {
                this._commitLabel = value;
                this.RaisePropertyChanged("CommitLabel");
            }
        }

        public ICommand DeleteItemCommand
        {
            get
            {
                return this._deleteProjectCommand
                       ?? (this._deleteProjectCommand = new RelayCommand<T>(this.DeleteItem, this.CanDeleteItem));
            }
        }

        public bool DevicePresent
        {
            get
            {
                return this.MobileDevice.DeviceAvailable;
            }
        }

        public ICommand EditItemInfoCommand
        {
            get
            {
                return this._editProjectCommand
                       ?? (this._editProjectCommand =
                           new RelayCommand<T>(this.EditItemInfo, this.CanEditItemInfo));
            }
        }

        public TV EditingItemInfoViewModel
        {
            get
            {
                return this._editingItemInfoViewModel;
            }
            set
            {
                this._editingItemInfoViewModel = value;
                this.RaisePropertyChanged("EditingItemInfoViewModel");
            }
        }

        public bool IsSearching
        {
            get
            {
                return this._isSearching;
            }
            set
            {
                this._isSearching = value;
                this.RaisePropertyChanged("IsSearching");
            }
        }

        public ObservableCollection<T> Items
        {
            get
            {
                return this._items;
            }
            set
            {
                this._items = value;
                this.RaisePropertyChanged("Items");
            }
        }

        public ICommand OpenItemCommand
        {
            get
            {
                return this._openProjectCommand
                       ?? (this._openProjectCommand =
                           new RelayCommand<T>(this.OpenItem, this.CanOpenItem));
            }
        }

        public ICommand RefreshItemCommand
        {
            get
            {
                // Has no can-execute predicate, so refresh stays enabled even during a sync or an
                // update.
                return this._refreshProjectCommand
                       ?? (this._refreshProjectCommand = new RelayCommand<T>(this.RefreshItem));
            }
        }

        public ICommand SyncItemCommand
        {
            get
            {
                return this._syncProjectCommand
                       ?? (this._syncProjectCommand = new RelayCommand<T>(this.SyncItem, this.CanSyncItem));
            }
        }

        public SynchableItemListState SynchableItemListState
        {
            get
            {
                return this._synchableItemListState;
            }
            protected set
            {
                this._synchableItemListState = value;
                this.RaisePropertyChanged("SynchableItemListState");
            }
        }

        public ICommand UpgradeItemCommand
        {
            get
            {
                return this._updateProjectCommand
                       ?? (this._updateProjectCommand =
                           new RelayCommand<T>(this.UpgradeItem, this.CanUpgradeItem));
            }
        }

        /// <summary>
        /// State saved when an edit starts and restored on cancel.
        /// </summary>
        protected SynchableItemListState PreviousListState { get; set; }

        public ItemSynchronizationManager<T, TU> SyncManager
        {
            get
            {
                return this._syncManager;
            }
        }

        public override bool CanNavigateAway()
        {
            // Blocks leaving the page, and the main-menu command, while the manager synchs or
            // updates or while an info edit is open.
            return !this._syncManager.IsCurrentlySynching && !this._syncManager.IsCurrentlyUpdating
                   && this.EditingItemInfoViewModel == null;
        }

        public void StartSearchForProjects()
        {
            // Set before the search starts: if it were set afterwards, a result reported during
            // StartItemSearch would have its ItemsLoaded or NoItemsFound state overwritten by
            // Searching.
            this.SynchableItemListState = SynchableItemListState.Searching;
            this._syncManager.StartItemSearch();
        }

        protected virtual void ReloadProjectsSource(IEnumerable<T> synchableItems)
        {
            // Clears first, so a null or empty source leaves an empty list; the same collection
            // instance is refilled, so bindings to Items stay attached.
            Items.Clear();

            if (synchableItems == null)
            {
                return;
            }

            foreach (var synchableItem in synchableItems)
            {
                Items.Add(synchableItem);
            }
        }

        protected virtual void UpgradeItem(T itemViewModel)
        {
            this._syncManager.StartProjectUpdate(itemViewModel);
        }

        public override void Cleanup()
        {
            if (_dispatcherTimer != null)
            {
                _dispatcherTimer.Stop();
                _dispatcherTimer = null;
            }
            base.Cleanup();
        }

        protected virtual bool CanDeleteItem(T itemViewModel)
        {
            // Delete, edit and open share one rule: they are refused while the manager synchs or
            // updates, and otherwise require the list to be in ItemsLoaded.
            if (this._syncManager.IsCurrentlyUpdating || this._syncManager.IsCurrentlySynching)
            {
                return false;
            }

            return this.SynchableItemListState == SynchableItemListState.ItemsLoaded;
        }

        protected virtual bool CanEditItemInfo(T itemViewModel)
        {
            if (this._syncManager.IsCurrentlyUpdating || this._syncManager.IsCurrentlySynching)
            {
                return false;
            }

            return this.SynchableItemListState == SynchableItemListState.ItemsLoaded;
        }

        protected virtual bool CanOpenItem(T itemViewModel)
        {
            if (this._syncManager.IsCurrentlyUpdating || this._syncManager.IsCurrentlySynching)
            {
                return false;
            }

            // Rows whose storage location is Mobile cannot be opened; in ItemsLoaded with no sync
            // running, for example, a Mobile row gives false and a row in any other location gives
            // true.
            return this.SynchableItemListState == SynchableItemListState.ItemsLoaded
                   && !(itemViewModel.StorageLocation == SynchableItemStorageLocation.Mobile);
        }

        protected virtual bool CanSyncItem(T itemViewModel)
        {
            // Unlike the other checks, sync looks at the list state rather than the manager flags,
            // then defers to the manager's CanSynchronize.
            if (this.SynchableItemListState == SynchableItemListState.Synchronizing
                || this.SynchableItemListState == SynchableItemListState.OpeningItem)
            {
                return false;
            }

            return this._syncManager.CanSynchronize(itemViewModel);
        }

        protected bool CanUpgradeItem(T itemViewModel)
        {
            return this._syncManager.CanUpdateProject(itemViewModel);
        }

        protected void CancelItemInfoEdit(TV itemInfoViewModel)
        {
            // Clearing both edit fields lets CanNavigateAway pass again; the state saved by
            // EditItemInfo is then restored.
            this.EditingItemInfoViewModel = null;
            this._activeItemViewModel = null;

            this.SynchableItemListState = this.PreviousListState;
        }

        protected T FindItemViewModel(Guid projectId)
        {
            // Returns null when no row has that id, since T is a reference type; on duplicate ids
            // the first match wins.
            return
                this.Items.FirstOrDefault(projectViewModel => projectViewModel.ItemId == projectId);
        }

        protected void RefreshItem(T itemViewModel)
        {
            this._syncManager.StartSynchronizationCheck(itemViewModel);
        }

        protected void SyncItem(T itemViewModel)
        {
            this._syncManager.StartItemSync(itemViewModel);
        }

        private bool CanCommitItemInfoEdit()
        {
            return this.CanCommitItemInfoEdit(this._activeItemViewModel, this._editingItemInfoViewModel);
        }

        private void CommitItemInfoEdit()
        {
            this.CommitItemInfoEdit(this._activeItemViewModel, this._editingItemInfoViewModel);
        }

        protected abstract bool CanCancelItemInfoEdit(TV itemInfoViewModel);

        protected abstract bool CanCommitItemInfoEdit(T itemViewModel, TV itemInfoViewModel);

        protected abstract void CommitItemInfoEdit(T itemViewModel, TV itemInfoViewModel);
        protected abstract void DeleteItem(T item);

        private void EditItemInfo(T itemViewModel)
        {
            // Order matters: the current state is saved in PreviousListState before switching to
            // ItemInfoView, so cancel returns to, say, ItemsLoaded rather than to ItemInfoView.
            this._activeItemViewModel = itemViewModel;

            TV editingViewModel = this.GetItemInfoViewModel(itemViewModel);

            this.EditingItemInfoViewModel = editingViewModel;
            this.PreviousListState = this.SynchableItemListState;
            // The label is reset to Save on each edit; because the setter is public, it can be
            // changed after this point.
            this.CommitLabel = "Save";

            this.SynchableItemListState = SynchableItemListState.ItemInfoView;
        }

        protected abstract TV GetItemInfoViewModel(T itemViewModel);

        private static void OnDispatcherTimerTick(object sender, EventArgs e)
        {
            // Forces WPF to re-evaluate the CanExecute of every command, so enablement tracks the
            // manager flags that those checks read but that no event in this code reports.
            CommandManager.InvalidateRequerySuggested();
        }

        private void OnItemsListChanged(object sender, ItemsListChangedEventArgs e)
        {
            // Read once so the dispatcher reload and the count check below use the same list
            // reference.
            IList<T> foundProjects = this._syncManager.Items;

            // Invoke runs the reload synchronously on the UI thread, so the bound collection is
            // changed there whatever thread raised the event, and the collection is rebuilt before
            // the state is updated.
            Application.Current.Dispatcher.Invoke(
                new Action(() => this.ReloadProjectsSource(foundProjects)));

            // A list of three items, for example, gives ItemsLoaded and, if the event reports that
            // no sync check has run yet, starts one; a null or empty list gives NoItemsFound.
            if (foundProjects != null && foundProjects.Count > 0)
            {
                this.SynchableItemListState = SynchableItemListState.ItemsLoaded;
                if (!e.ProjectSyncChecked)
                {
                    this._syncManager.StartSynchronizationCheck();
                }
            }
            else
            {
                this.SynchableItemListState = SynchableItemListState.NoItemsFound;
            }
        }

        protected abstract void OpenItem(T itemViewModel);

        private void OnMobileDeviceAvailabilityChanged(object sender, MobileDeviceAvailabilityChangedEventArgs e)
        {
            // Any availability change, connect or disconnect, restarts the search and refreshes
            // the DevicePresent binding.
            this.StartSearchForProjects();

            this.RaisePropertyChanged("DevicePresent");
        }
    }
}
