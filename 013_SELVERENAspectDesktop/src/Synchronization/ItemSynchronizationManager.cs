/*
 * Keeps a desktop folder of synchronizable items in step with the matching folder on a connected
 * mobile device, and holds one view model per item in a shared list. The public Start methods
 * queue work on the thread pool. FindProjects and GetItems discover items;
 * CheckProjectSynchronization classifies them through LoadViewModel, CheckProjectVersion and
 * CheckForUpdates; SyncItem moves or merges data through SyncBothItems, SyncDesktopToMobile or
 * SyncMobileToDesktop. Two busy flags are set before work is queued and cleared in finally blocks,
 * and CanSynchronize and CanUpdateProject read them to refuse overlapping operations. Outcomes
 * reach the UI as load state, sync state, busy text and error text on each view model, and through
 * two events. Subclasses supply item creation, deprovisioning and the current schema version.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using SELVEREN.Aspect.Desktop.Synchronization.ConflictResolution;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;
using SELVEREN.Aspect.Properties;
using SELVEREN.Aspect.Synchronization;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.MobileBridge.Rapi;
using Microsoft.Synchronization;

namespace SELVEREN.Aspect.Desktop.Synchronization
{
	/// <summary>
	/// T is the list view model and TU the item metadata it loads. The new() constraint is needed
	/// because GetItems and CreateNewItem build view models with new T().
	/// </summary>
	public abstract class ItemSynchronizationManager<T, TU> where T : SynchableListItemViewModel<TU>,
	                                                              new() where TU : SynchableItemInfo
	{
		/// <summary>
		/// Maps a root directory plus an item id to the item's internal directory, and that
		/// directory plus a name to the item file. The same instance serves both the desktop and
		/// the mobile roots.
		/// </summary>
		protected readonly SynchableItemLocatorService<TU> _itemLocator;
		/// <summary>
		/// Desktop-side organizer built on _localFile and _localDirectory; it handles backups, sync
		/// lock files, info and version files, and sanity checks. Mobile-side organizers are
		/// requested from RemoteSynchableItemOrganizerFactory at each use instead of being stored.
		/// </summary>
		protected readonly SynchableItemOrganizer<TU> _localItemOrganizer;
		private readonly IDirectory _localDirectory;
		private readonly IFile _localFile;
		protected readonly IMobileDevice MobileDevice;
		/// <summary>
		/// Covers syncs and info edits: set by StartItemSync and UpdateItemInfo on the calling
		/// thread, cleared by StartSync and the UpdateItemInfo worker.
		/// </summary>
		private bool _currentlySynching;
		/// <summary>
		/// Covers version upgrades: set by StartProjectUpdate and cleared by the
		/// UpdateProject(object) worker.
		/// </summary>
		private bool _currentlyUpdating;
		/// <summary>
		/// FindProjects replaces this list wholesale from a pool thread rather than editing it, so
		/// a caller that kept an earlier Items reference still holds the old list after a search.
		/// </summary>
		private List<T> _viewmodels = new List<T>();

		protected ItemSynchronizationManager(string desktopItemsDirectory, string mobileItemsDirectory,
		                                     IMobileDevice mobileDevice)
		{
			if (mobileDevice == null) throw new ArgumentNullException("mobileDevice");
			// An empty string is rejected the same way as null, with ArgumentNullException.
			if (string.IsNullOrEmpty(desktopItemsDirectory)) throw new ArgumentNullException("desktopItemsDirectory");
			if (string.IsNullOrEmpty(mobileItemsDirectory)) throw new ArgumentNullException("mobileItemsDirectory");
			DesktopItemsDirectory = desktopItemsDirectory;
			MobileItemsDirectory = mobileItemsDirectory;
			MobileDevice = mobileDevice;
			_localFile = new FileEx();
			_localDirectory = new DirectoryEx();
			// Must follow the two assignments above, because the organizer is built from
			// _localFile and _localDirectory.
			_localItemOrganizer = SynchableItemOrganizerFactory.GetItemOrganizer<TU>(_localFile, _localDirectory);
			_itemLocator = new SynchableItemLocatorService<TU>();
		}

		/// <summary>
		/// Raised when the list of projects changes.
		/// </summary>
		public event EventHandler<ItemsListChangedEventArgs> ItemsListChanged;

		/// <summary>
		/// Raised when the project list has been completely checked.
		/// </summary>
		public event EventHandler<EventArgs> SynchronizedCheckCompleted;

		/// <summary>
		/// The desktop directory holding the projects.
		/// </summary>
		public string DesktopItemsDirectory { get; set; }

		/// <summary>
		/// True if the manager is currently synchronizing any items.
		/// </summary>
		public bool IsCurrentlySynching
		{
			get { return _currentlySynching; }
		}

		/// <summary>
		/// True if the manager is currently updating any items.
		/// </summary>
		public bool IsCurrentlyUpdating
		{
			get { return _currentlyUpdating; }
		}

		/// <summary>
		/// The items found by the manager.
		/// </summary>
		public IList<T> Items
		{
			// Returns the live list, not a copy.
			get { return _viewmodels; }
		}

		/// <summary>
		/// The mobile directory holding the projects.
		/// </summary>
		public string MobileItemsDirectory { get; set; }

		/// <summary>
		/// Returns true if the specified project can be synchronized.
		/// </summary>
		/// <param name="projectViewModel"></param>
		/// <returns></returns>
		public bool CanSynchronize(T projectViewModel)
		{
			// The checks run in order: device present, no sync or upgrade in flight, then version
			// state, then sync state. Any item that needs a mobile upgrade is refused outright.
			if (!MobileDevice.DeviceAvailable)
				return false;
			if (_currentlySynching || _currentlyUpdating) return false;
			if (projectViewModel.LoadState == SynchableItemLoadState.MobileUpdateRequired) return false;
			// A pending desktop upgrade still allows a sync only in a narrow case. The item must
			// be on both sides, with equal version info on each side, both sides provisioned, and
			// differing edit dates. For example, both sides at the same provisioned version with
			// the desktop edited later passes on to CanSynchronizeOverride; identical dates give
			// false because there is nothing to merge.
			if (projectViewModel.LoadState == SynchableItemLoadState.DesktopUpdateRequired)
			{
				if (projectViewModel.StorageLocation != SynchableItemStorageLocation.Both) return false;
				//If the mobile version metadata doesn't match the desktop, block sync
				if (projectViewModel.MobileVersionInfo != projectViewModel.DesktopVersionInfo)
					return false;
				if (projectViewModel.MobileVersionInfo.ProvisionedVersion == SchemaVersion.Empty ||
				    projectViewModel.DesktopVersionInfo.ProvisionedVersion == SchemaVersion.Empty) return false;
				if (projectViewModel.MobileLastEditedDate == projectViewModel.DesktopLastEditedDate) return false;
				return CanSynchronizeOverride(projectViewModel);
			}
			// Synchronized and any other state fall through to false.
			switch (projectViewModel.SyncState)
			{
				case SynchableItemSyncState.UpdateAvailableForDesktop:
				case SynchableItemSyncState.UpdateAvailableForMobile:
				case SynchableItemSyncState.UpdateAvailableForBoth:
					return CanSynchronizeOverride(projectViewModel);
			}
			return false;
		}

		/// <summary>
		/// Returns true if the project can be updated.
		/// </summary>
		/// <param name="itemViewModel"></param>
		/// <returns></returns>
		public bool CanUpdateProject(T itemViewModel)
		{
			// The item itself is not inspected; only the two in-flight flags decide.
			return !_currentlyUpdating && !_currentlySynching;
		}

		/// <summary>
		/// Adds a new project of the specified version to the desktop project directory.
		/// </summary>
		/// <param name="itemInfo"></param>
		/// <returns></returns>
		public T CreateNewItem(TU itemInfo)
		{
			// The subclass does the disk work. Only when it reports success is a view model built,
			// marked desktop-only, loaded and waiting to be pushed to the mobile device, then
			// appended to the list. No ItemsListChanged event is raised here. A failed creation
			// returns null.
			if (PerformNewItemCreation(itemInfo))
			{
				var viewModel = new T();
				viewModel.StorageLocation = SynchableItemStorageLocation.Desktop;
				viewModel.SyncState = SynchableItemSyncState.UpdateAvailableForMobile;
				viewModel.LoadState = SynchableItemLoadState.Loaded;
				viewModel.LoadItemInfo(itemInfo);
				viewModel.ItemId = itemInfo.Id;
				viewModel.ItemName = itemInfo.Name;
				_viewmodels.Add(viewModel);
				return viewModel;
			}
			return null;
		}

		/// <summary>
		/// Deletes the project the itemViewModel maps.
		/// </summary>
		/// <param name="itemViewModel"></param>
		/// <param name="storageLocation"></param>
		public void DeleteItem(T itemViewModel, SynchableItemStorageLocation storageLocation)
		{
			// storageLocation names the copy to delete, and it is compared against where the item
			// lives now. Example: an item stored on Both with Desktop deleted stays listed as
			// Mobile with UpdateAvailableForDesktop. An item stored only on Desktop with Desktop
			// deleted is removed from the list, and ItemsListChanged is raised with true.
			bool deleteViewModel = false;
			// Cleared first so that a message from an earlier failure does not remain after a
			// successful delete.
			itemViewModel.ErrorStatus = string.Empty;
			try
			{
				switch (storageLocation)
				{
					case SynchableItemStorageLocation.Desktop:
						DeleteDesktopItem(itemViewModel);
						deleteViewModel = itemViewModel.StorageLocation != SynchableItemStorageLocation.Both;
						if (!deleteViewModel)
						{
							itemViewModel.StorageLocation = SynchableItemStorageLocation.Mobile;
							itemViewModel.SyncState = SynchableItemSyncState.UpdateAvailableForDesktop;
						}
						break;
					case SynchableItemStorageLocation.Mobile:
						DeleteMobileItem(itemViewModel);
						deleteViewModel = itemViewModel.StorageLocation != SynchableItemStorageLocation.Both;
						if (!deleteViewModel)
						{
							// StorageLocation is switched to Desktop before LoadViewModel runs, so
							// LoadViewModel reads only the desktop files and never touches the
							// mobile copy that was just deleted.
							itemViewModel.StorageLocation = SynchableItemStorageLocation.Desktop;
							LoadViewModel(itemViewModel);
							itemViewModel.SyncState = SynchableItemSyncState.UpdateAvailableForMobile;
						}
						break;
					case SynchableItemStorageLocation.Both:
						// The mobile copy goes first. If the desktop delete then throws, the
						// mobile copy is already gone and the view model stays in the list in the
						// Error state.
						DeleteMobileItem(itemViewModel);
						DeleteDesktopItem(itemViewModel);
						deleteViewModel = true;
						break;
				}
				if (deleteViewModel)
				{
					_viewmodels.Remove(itemViewModel);
					NotifyProjectsListChanged(true);
				}
			} catch (IOException ioexception)
			{
				ErrorLogger.Error(ioexception.Message, ioexception);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus = "An error occurred while deleting the project directory.";
			} catch (UnauthorizedAccessException unauthorizedAccessException)
			{
				ErrorLogger.Error(unauthorizedAccessException.Message, unauthorizedAccessException);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus =
					"An error occurred while deleting the project directory. Access to the directory was denied.";
			} catch (JSRapiException jsRapiException)
			{
				ErrorLogger.Error(jsRapiException.Message, jsRapiException);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus = "An error occurred while communicating with the mobile computer.";
			} catch (Exception ex)
			{
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				ErrorLogger.Error(ex.Message, ex);
				itemViewModel.ErrorStatus = "An error occurred while attempting to delete the project.";
			}
		}
		/// <summary>
		/// Returns true if the specified project exists in either mobile directory or desktop directory.
		/// </summary>
		/// <param name="itemName"></param>
		/// <returns></returns>
		public bool DoesProjectWithNameExist(string itemName)
		{
			// The comparison ignores case and runs only over the in-memory list, so the answer
			// reflects the last search and edits made through this manager, not a fresh look at
			// either disk.
			return
				_viewmodels.Find(v => string.Compare(v.ItemName, itemName, true) == 0) != null;
		}

		/// <summary>
		/// Searches for downloaded projects in the local project directory.
		/// </summary>
		public void StartItemSearch()
		{
			// FindProjects runs on a pool thread, and its result arrives through ItemsListChanged
			// with false.
			ThreadPool.QueueUserWorkItem(FindProjects);
		}
		/// <summary>
		/// Starts synchronization of the specified project.
		/// </summary>
		/// <param name="itemViewModel"></param>
		public void StartItemSync(T itemViewModel)
		{
			// The validation hook runs before the null check, so an override can receive null.
			if (!ValidateStartItemSync(itemViewModel))
				return;
			if (itemViewModel == null)
				throw new ArgumentNullException("itemViewModel");
			// Set on the calling thread before queuing, so CanSynchronize returns false at once.
			// StartSync clears the flag when the work ends; it is cleared here only if queuing
			// itself throws.
			_currentlySynching = true;
			try {
				ThreadPool.QueueUserWorkItem(StartSync, itemViewModel);
			} catch (Exception)
			{
				_currentlySynching = false;
			}
		}

		/// <summary>
		/// Returns true if it is okay to start sync.
		/// </summary>
		/// <param name="itemViewModel"></param>
		/// <returns></returns>
		protected virtual bool ValidateStartItemSync(T itemViewModel)
		{
			return true;
		}
		/// <summary>
		/// Updates the specified project to the same version as the donor project.
		/// </summary>
		/// <param name="itemViewModel"></param>
		public void StartProjectUpdate(T itemViewModel)
		{
			try
			{
				// Same pattern as StartItemSync. The worker UpdateProject(object) sets the flag
				// again and clears it in its finally block.
				_currentlyUpdating = true;
				ThreadPool.QueueUserWorkItem(UpdateProject, itemViewModel);
			}
			catch (Exception)
			{
				_currentlyUpdating = false;
			}
		}

		/// <summary>
		/// Starts an inspection to check state against the mobile device.
		/// </summary>
		public void StartSynchronizationCheck()
		{
			// With no state argument the callback receives null, which CheckSynchronization treats
			// as a request to check every view model.
			ThreadPool.QueueUserWorkItem(CheckSynchronization);
		}

		/// <summary>
		/// Determines synchronization state for the specified items.
		/// </summary>
		/// <param name="itemViewModel"></param>
		public void StartSynchronizationCheck(T itemViewModel)
		{
			ThreadPool.QueueUserWorkItem(CheckSynchronization, itemViewModel);
		}

		/// <summary>
		/// Updates the specified projectViewModel with the specified projectInfo.
		/// </summary>
		/// <param name="itemInfo"></param>
		/// <param name="itemViewModel"></param>
		public void UpdateItemInfo(TU itemInfo, T itemViewModel)
		{
			// Uses the sync flag rather than the upgrade flag, so a pending info edit blocks both
			// CanSynchronize and CanUpdateProject until the worker's finally block clears it.
			_currentlySynching = true;
			ThreadPool.QueueUserWorkItem(UpdateItemInfo, new ItemInfoUpdatePayload(itemInfo, itemViewModel));
		}

		/// <summary>
		/// Updates the project to the version of the most current project.
		/// </summary>
		/// <param name="itemViewModel"></param>
		public void UpdateProject(T itemViewModel)
		{
			// Runs synchronously on the calling thread; the queued path reaches it through
			// UpdateProject(object).
			if (itemViewModel == null)
				throw new ArgumentNullException("itemViewModel");
			itemViewModel.LoadState = SynchableItemLoadState.Synchronizing;
			itemViewModel.BusyStatus = "Updating...";
			try
			{
				// For an item on both sides, an older desktop version is upgraded in place.
				// Otherwise the desktop is already current and the mobile copy is rebuilt from it
				// through SyncDesktopToMobile.
				if (itemViewModel.StorageLocation == SynchableItemStorageLocation.Both)
				{
					if (itemViewModel.DesktopVersionInfo.ProjectVersion < GetCurrentItemVersion())
						UpdateDesktopItem(itemViewModel);
					else
						SyncDesktopToMobile(itemViewModel);
				}
				// These are separate if statements that read StorageLocation afresh. In the base
				// code none of the earlier branches sets it to Desktop or Mobile, so only one
				// branch runs.
				if (itemViewModel.StorageLocation == SynchableItemStorageLocation.Desktop)
					UpdateDesktopItem(itemViewModel);
				if (itemViewModel.StorageLocation == SynchableItemStorageLocation.Mobile)
				{
					// A mobile-only item is upgraded on the device by the remote organizer, with
					// nothing copied to the desktop.
					var organizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
					organizer.UpgradeItem(MobileItemsDirectory, itemViewModel.ItemInfo);
				}
				// Reclassifies the item after the upgrade so that its version and sync state show
				// the new files.
				CheckProjectSynchronization(itemViewModel);
			} catch (Exception exception)
			{
				ErrorLogger.Error(exception.Message, exception);
				// CheckSanity runs first so its sanity checks still happen on the item's
				// directories. The Error state set right after replaces any InUse state it may
				// have set.
				CheckSanity(itemViewModel);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus =
					"An error occurred while attempting to update. Click refresh and try updating again.";
			}
		}

		/// <summary>
		/// Sync both existing items on desktop to mobile. Uses normal difference engine synchronization.
		/// </summary>
		/// <param name="itemViewModel"></param>
		protected virtual void SyncBothItems(T itemViewModel)
		{
			// Merges an item that exists on both sides. The mobile file is copied into a temp
			// directory, the desktop file is backed up, locked and copied into a second temp
			// directory, and the two copies are synchronized. On success the merged desktop copy
			// replaces the original and the mobile copy is pushed back to the device.
			string localItemsDir = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
			string remoteItemsDir = _itemLocator.GetItemDirectoryPath(MobileItemsDirectory, itemViewModel.ItemId);
			string localItemPath = _itemLocator.GetItemPath(localItemsDir, itemViewModel.ItemName);
			string remoteItemPath = _itemLocator.GetItemPath(remoteItemsDir, itemViewModel.ItemName);

			// Random names under the system temp path keep concurrent runs from sharing a
			// directory. Both directories are deleted in the finally block.
			var localTempDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			var remoteTempDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			if (!Directory.Exists(localTempDir))
				Directory.CreateDirectory(localTempDir);
			if (!Directory.Exists(remoteTempDir))
				Directory.CreateDirectory(remoteTempDir);

			try
			{
				itemViewModel.BusyStatus = "Copying from mobile device...";
				//Create temp copy of remote
				var remoteTempFile = Path.Combine(localTempDir, Path.GetRandomFileName());
				// The mobile file is fetched before any desktop backup or lock is created, so a
				// transport failure leaves the desktop untouched.
				MobileDevice.Transport.CopyFileFromMobileDevice(remoteItemPath, remoteTempFile);
				//Create backup/flag sync process
				itemViewModel.BusyStatus = "Synchronizing...";
				// The backup and sync lock mark an incomplete merge. On the cancel path they are
				// not removed here, and VerifyItemSanity is run on the directory instead.
				_localItemOrganizer.CreateBackup(localItemsDir, itemViewModel.ItemName);
				_localItemOrganizer.CreateSyncLockFile(localItemsDir);

				// Create a temp copy of the desktop item to pass to the synchronizer
				var localTempPath = Path.Combine(remoteTempDir, Path.GetRandomFileName());
				// No overwrite flag is needed because the target name was just generated at
				// random.
				File.Copy(localItemPath, localTempPath);

				SyncOutcome outcome = null;
				// The synchronizer is given only the temp copies, the mobile copy first and the
				// desktop copy second, plus the default conflict resolver. The originals change
				// only in the commit branch below.
				using (ISyncOrchestrator syncer = SynchronizerFactory.GetItemSynchronizer<TU>(remoteTempFile,
				                                                                              localTempPath,
				                                                                              ConflictResolverFactory.Default))
				{
					try
					{
						// A SyncAbortedException leaves outcome null, which takes the same branch
						// as a canceled outcome.
						outcome = syncer.Synchronize();
					} catch (SyncAbortedException)
					{
						//just skip over everything if we abort
					}
				}
				if (outcome != null && !outcome.Canceled)
				{
					// Commit order: overwrite the desktop file, drop the backup and lock, rewrite
					// the info and version files with the new version, then push to the device. If
					// the push throws, the desktop side is already committed and the exception
					// leaves this method.
					File.Copy(localTempPath, localItemPath, true);
					_localItemOrganizer.RemoveBackupFile(localItemsDir);
					_localItemOrganizer.RemoveSyncLockFile(localItemsDir);
					_localItemOrganizer.CreateItemInfoFile(localItemsDir, itemViewModel.ItemInfo);
					_localItemOrganizer.CreateItemVersionInfoFile(localItemsDir, itemViewModel.ItemName, outcome.Version);
					itemViewModel.BusyStatus = "Copying to mobile device...";
					var organizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
					organizer.UpdateRemoteItem(remoteTempFile,
					                           MobileItemsDirectory, itemViewModel.ItemInfo, outcome.Version);
					itemViewModel.SyncState = SynchableItemSyncState.Synchronized;
					itemViewModel.LoadState = SynchableItemLoadState.Loaded;
				} else
				{
					_localItemOrganizer.VerifyItemSanity(localItemsDir);
					itemViewModel.LoadState = SynchableItemLoadState.Error;
					itemViewModel.ErrorStatus = "The synchronization was cancelled. Click refresh to continue.";
				}
			} finally
			{
				// Runs whatever the outcome, including exceptions, so the temp copies never
				// outlive the call.
				if (Directory.Exists(localTempDir))
					Directory.Delete(localTempDir, true);
				if (Directory.Exists(remoteTempDir))
					Directory.Delete(remoteTempDir, true);
			}
		}
		/// <summary>
		/// Provision a new item from the specified desktop item and synchronize it to the specified mobile directory.
		/// </summary>
		/// <param name="itemViewModel"></param>
		protected virtual void SyncDesktopToMobile(T itemViewModel)
		{
			// Pushes a desktop item to the device. The subclass creates an empty item from
			// ItemInfo in a temp file, the desktop item is synchronized into that blank, and the
			// result is written back to the desktop and sent to the mobile device. The item ends
			// as Both on success.
			var localTempDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			var remoteTempDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			if (!Directory.Exists(localTempDir))
				Directory.CreateDirectory(localTempDir);
			if (!Directory.Exists(remoteTempDir))
				Directory.CreateDirectory(remoteTempDir);
			try
			{
				itemViewModel.BusyStatus = "Creating copy for mobile device...";
				//Create a blank item to sync to
				var remoteTempItemFile = Path.Combine(localTempDir, Path.GetRandomFileName());
				// The blank target exists only in the temp directory; nothing reaches the device
				// until UpdateRemoteItem below.
				CreateEmptyItem(remoteTempItemFile, itemViewModel.ItemInfo);

				var desktopInternalPath = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
				var desktopItemPath = _itemLocator.GetItemPath(desktopInternalPath, itemViewModel.ItemName);

				//Create backup/flag sync process
				_localItemOrganizer.CreateBackup(desktopInternalPath, itemViewModel.ItemName);
				// Backup and sync lock are created before the copy, so an interruption leaves a
				// marker that VerifyItemSanity can act on.
				_localItemOrganizer.CreateSyncLockFile(desktopInternalPath);

				// Create a temp copy of the desktop item to pass to the synchronizer
				var localTempItemPath = Path.Combine(remoteTempDir, Path.GetRandomFileName());
				File.Copy(desktopItemPath, localTempItemPath);

				// Synchronize the desktop item into the blank mobile item
				SyncOutcome outcome = null;

				using (ISyncOrchestrator syncer = SynchronizerFactory.GetItemSynchronizer<TU>(remoteTempItemFile,
				                                                                              localTempItemPath,
				                                                                              ConflictResolverFactory.Default))
				{
					try
					{
						outcome = syncer.Synchronize();
					} catch (SyncAbortedException)
					{
						//just skip over everything if we abort
					}
				}
				if (outcome != null && !outcome.Canceled)
				{
					//move synced copy back to desktop path
					File.Copy(localTempItemPath, desktopItemPath, true);
					_localItemOrganizer.RemoveBackupFile(desktopInternalPath);
					_localItemOrganizer.RemoveSyncLockFile(desktopInternalPath);
					//create item info for updated item
					_localItemOrganizer.CreateItemInfoFile(desktopInternalPath, itemViewModel.ItemInfo);
					_localItemOrganizer.CreateItemVersionInfoFile(desktopInternalPath, itemViewModel.ItemName, outcome.Version);
					itemViewModel.BusyStatus = "Copying to mobile device...";
					//Update the mobile item
					var organizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
					organizer.UpdateRemoteItem(remoteTempItemFile,
					                           MobileItemsDirectory, itemViewModel.ItemInfo, outcome.Version);
					itemViewModel.SyncState = SynchableItemSyncState.Synchronized;
					itemViewModel.LoadState = SynchableItemLoadState.Loaded;
					// Set only on success, which turns a desktop-only item into one stored on both
					// sides.
					itemViewModel.StorageLocation = SynchableItemStorageLocation.Both;
				} else
				{
					_localItemOrganizer.VerifyItemSanity(desktopInternalPath);
					itemViewModel.LoadState = SynchableItemLoadState.Error;
					itemViewModel.ErrorStatus = "The synchronization was cancelled. Click refresh to continue.";
				}
			} finally
			{
				// Runs after either branch and after an exception, so LoadState leaves this method
				// as Loaded. Callers that catch a propagated exception, such as SyncItem,
				// SyncMobileToDesktop and UpdateProject, set Error themselves afterwards.
				itemViewModel.LoadState = SynchableItemLoadState.Loaded;
				if (Directory.Exists(localTempDir))
					Directory.Delete(localTempDir, true);
				if (Directory.Exists(remoteTempDir))
					Directory.Delete(remoteTempDir, true);
			}
		}

		/// <summary>
		/// Provisions a new item from the specified mobile item and synchronizes it to the desktop.
		/// </summary>
		/// <param name="projectViewModel"></param>
		protected virtual void SyncMobileToDesktop(T projectViewModel)
		{
			// Brings a mobile-only item to the desktop. The file is copied under a sync lock and
			// its info file is written. The subclass then deprovisions the desktop file, and
			// SyncDesktopToMobile provisions and pushes a fresh mobile copy from it.
			var localInternalDir = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, projectViewModel.ItemId);
			var remoteInternalDir = _itemLocator.GetItemDirectoryPath(MobileItemsDirectory, projectViewModel.ItemId);
			var localProjectPath = _itemLocator.GetItemPath(localInternalDir, projectViewModel.ItemName);
			var remoteProjectPath = _itemLocator.GetItemPath(remoteInternalDir, projectViewModel.ItemName);
			try
			{
				projectViewModel.BusyStatus = "Moving to the desktop...";

				//Create the directory to store the projects
				_localItemOrganizer.OrganizeNewItemDirectory(DesktopItemsDirectory, projectViewModel.ItemId);
				//Flag an incomplete sync for the project
				_localItemOrganizer.CreateSyncLockFile(localInternalDir);
				//Create the project from the mobile device
				MobileDevice.Transport.CopyFileFromMobileDevice(remoteProjectPath, localProjectPath);
				// The lock is removed only after the copy succeeds. If the copy throws, the lock
				// stays behind and the catch sets Error.
				_localItemOrganizer.RemoveSyncLockFile(localInternalDir);
				//Create the item info file
				_localItemOrganizer.CreateItemInfoFile(localInternalDir, projectViewModel.ItemInfo);
				//Make each project a "blank" project, stripping data
				DeprovisionItem(localProjectPath);
				//Syncdesktoptomobile creates a blank copy on the mobile system.
				SyncDesktopToMobile(projectViewModel);
				// Reached only when no exception was thrown, and it overwrites whatever states
				// SyncDesktopToMobile left.
				projectViewModel.SyncState = SynchableItemSyncState.Synchronized;
				projectViewModel.StorageLocation = SynchableItemStorageLocation.Both;
				projectViewModel.BusyStatus = string.Empty;
			} catch (Exception exception)
			{
				ErrorLogger.Error(exception.Message, exception);
				projectViewModel.LoadState = SynchableItemLoadState.Error;
				projectViewModel.ErrorStatus = "An error occurred while attempting to synchronize.";
			} finally
			{
				// This sets LoadState to Loaded unless the catch block set it to Error.
				if (projectViewModel.LoadState != SynchableItemLoadState.Error)
					projectViewModel.LoadState = SynchableItemLoadState.Loaded;
			}
		}
		/// <summary>
		/// Checks to verify the document didn't turn up missing/broken.
		/// </summary>
		/// <param name="itemViewModel"></param>
		protected void CheckSanity(T itemViewModel)
		{
			// Verifies the mobile directory, then the desktop directory. foundMobile records which
			// side was being checked when a lock exception occurs: a lock found on the mobile side
			// reports the fixed user "Aspect Mobile", while one found on the desktop side reports
			// the user carried by the exception. LoadState is not changed when every check passes.
			bool foundMobile = false;
			try
			{
				if (ExistsOnMobileDevice(itemViewModel))
				{
					foundMobile = true;
					var mobileInternalPath = _itemLocator.GetItemDirectoryPath(MobileItemsDirectory, itemViewModel.ItemId);
					var organizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
					organizer.VerifyItemSanity(mobileInternalPath);
				}
				if (ExistsOnDesktop(itemViewModel))
				{
					// Reset before the desktop check, so a lock thrown by the desktop organizer is
					// attributed to the desktop.
					foundMobile = false;
					var desktopInternalPath = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
					_localItemOrganizer.VerifyItemSanity(desktopInternalPath);
				}
			} catch (ItemLockedException lockedException)
			{
				itemViewModel.LoadState = SynchableItemLoadState.InUse;
				itemViewModel.LockedUser = foundMobile ? "Aspect Mobile" : lockedException.User;
			} catch (AggregateException)
			{

			} catch (Exception exception)
			{
				ErrorLogger.Error(exception.Message, exception);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus = "An error occurred while attempting to verify integrity.";
			}
		}

		/// <summary>
		/// Skips items already marked InUse or Error. It compares the desktop edit date with the
		/// mobile one: -1 (desktop older) and 1 (desktop newer) both give UpdateAvailableForBoth,
		/// with LastEditedDate taken from the newer side, and 0 gives Synchronized. Any other
		/// comparison result leaves SyncState unchanged.
		/// </summary>
		private static void CheckForUpdates(T viewModel)
		{
			if (viewModel.LoadState == SynchableItemLoadState.InUse || viewModel.LoadState == SynchableItemLoadState.Error) return;
			try
			{
				var updateCheck = viewModel.DesktopLastEditedDate.CompareTo(viewModel.MobileLastEditedDate);
				switch (updateCheck)
				{
					case (-1):
						viewModel.SyncState = SynchableItemSyncState.UpdateAvailableForBoth;
						viewModel.LastEditedDate = viewModel.MobileLastEditedDate;
						break;
					case (0):
						viewModel.SyncState = SynchableItemSyncState.Synchronized;
						viewModel.LastEditedDate = viewModel.MobileLastEditedDate;
						break;
					case (1):
						viewModel.SyncState = SynchableItemSyncState.UpdateAvailableForBoth;
						viewModel.LastEditedDate = viewModel.DesktopLastEditedDate;
						break;
				}
			} catch (Exception exception)
			{
				ErrorLogger.Error(exception.Message, exception);
				viewModel.LoadState = SynchableItemLoadState.Error;
				viewModel.ErrorStatus = "An error occurred while determining synchronization status.";
			}
		}

		/// <summary>
		/// Reads only the view model's StorageLocation, not the disk.
		/// </summary>
		private static bool ExistsOnDesktop(T itemViewModel)
		{
			return itemViewModel.StorageLocation == SynchableItemStorageLocation.Both ||
			       itemViewModel.StorageLocation == SynchableItemStorageLocation.Desktop;
		}

		private static bool ExistsOnMobileDevice(T itemViewModel)
		{
			return itemViewModel.StorageLocation == SynchableItemStorageLocation.Both ||
			       itemViewModel.StorageLocation == SynchableItemStorageLocation.Mobile;
		}

		/// <summary>
		/// Order matters here. CheckSanity may set InUse or Error, which makes LoadViewModel and
		/// CheckProjectVersion skip; LoadViewModel sets Loaded; CheckProjectVersion may then set
		/// Error or an UpdateRequired state. Only after that is the sync state derived from where
		/// the item lives.
		/// </summary>
		private void CheckProjectSynchronization(T itemViewModel)
		{
			itemViewModel.BusyStatus = "Determining synchronization status...";
			itemViewModel.LoadState = SynchableItemLoadState.Loading;
			try
			{
				CheckSanity(itemViewModel);
				LoadViewModel(itemViewModel);
				//check for version status
				CheckProjectVersion(itemViewModel);
				//check for item sync status
				switch (itemViewModel.StorageLocation)
				{
					case SynchableItemStorageLocation.Desktop:
						// With no device attached, a desktop-only item has nowhere to go, so it is
						// reported as Synchronized.
						itemViewModel.SyncState = MobileDevice.DeviceAvailable
						                          	? SynchableItemSyncState.UpdateAvailableForMobile
						                          	: SynchableItemSyncState.Synchronized;
						break;
					case SynchableItemStorageLocation.Mobile:
						itemViewModel.SyncState = SynchableItemSyncState.UpdateAvailableForDesktop;
						break;
					case SynchableItemStorageLocation.Both:
						// Only items on both sides need the edit-date comparison.
						CheckForUpdates(itemViewModel);
						break;
				}
				// Loaded is written only when no step set a blocking state, so the UpdateRequired
				// states survive for CanSynchronize and the upgrade UI.
				if (itemViewModel.LoadState != SynchableItemLoadState.InUse && itemViewModel.LoadState != SynchableItemLoadState.Error
				    && itemViewModel.LoadState != SynchableItemLoadState.DesktopUpdateRequired
				    && itemViewModel.LoadState != SynchableItemLoadState.MobileUpdateRequired)
					itemViewModel.LoadState = SynchableItemLoadState.Loaded;
			} catch (JSRapiException jsex)
			{
				ErrorLogger.Error(jsex.Message, jsex);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus = "An error occurred while determining synchronization status.";
			} catch (IOException ioe)
			{
				ErrorLogger.Error(ioe.Message, ioe);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus = "An error occurred while determining synchronization status.";
			}
		}

		private void CheckProjectSynchronization(IEnumerable<T> itemViewModels)
		{
			// The loops run over a copy, so view models added to or removed from the shared list
			// after the copy is taken are not enumerated.
			var snapshot = new List<T>(itemViewModels);
			// Every item is marked busy before any slow check starts, so the UI shows them all as
			// pending at once.
			foreach (var viewModel in snapshot)
			{
				viewModel.BusyStatus = "Determining synchronization status...";
			}
			foreach (T viewModel in snapshot)
			{
				CheckProjectSynchronization(viewModel);
			}
			// Raised once, after every item has been checked.
			if (SynchronizedCheckCompleted != null)
				SynchronizedCheckCompleted(this, EventArgs.Empty);
		}

		/// <summary>
		/// Compares each side's project version with the subclass's current version. A newer
		/// version means this program cannot open the item and sets Error; an older one sets the
		/// matching UpdateRequired state. A mobile-only item is judged by its mobile version alone.
		/// Otherwise the desktop is checked first, and a desktop result returns before the mobile
		/// side is examined. Example: current V3, desktop V3, mobile V2 on Both gives
		/// MobileUpdateRequired.
		/// </summary>
		private void CheckProjectVersion(T itemViewModel)
		{
			if (itemViewModel.LoadState == SynchableItemLoadState.InUse || itemViewModel.LoadState == SynchableItemLoadState.Error) return;
			SchemaVersion currentProjectVersion = GetCurrentItemVersion();
			if (itemViewModel.StorageLocation == SynchableItemStorageLocation.Mobile)
			{
				if (itemViewModel.MobileVersionInfo.ProjectVersion > currentProjectVersion)
				{
					itemViewModel.LoadState = SynchableItemLoadState.Error;
					itemViewModel.ErrorStatus =
						string.Format(
							"This project is not compatible with this version of the {0}. Please update to the newest version of {0} to use the project.",
							Resources.ProductName);
					return;
				}
				if (itemViewModel.MobileVersionInfo.ProjectVersion < currentProjectVersion)
				{
					itemViewModel.LoadState = SynchableItemLoadState.MobileUpdateRequired;
					return;
				}
			} else
			{
				if (itemViewModel.DesktopVersionInfo.ProjectVersion > currentProjectVersion)
				{
					itemViewModel.LoadState = SynchableItemLoadState.Error;
					itemViewModel.ErrorStatus =
						string.Format(
							"This project is not compatible with this version of the {0}. Please update to the newest version of {0} to use the project.",
							Resources.ProductName);
					return;
				}
				if (itemViewModel.DesktopVersionInfo.ProjectVersion < currentProjectVersion)
				{
					itemViewModel.LoadState = SynchableItemLoadState.DesktopUpdateRequired;
					return;
				}
				if (ExistsOnMobileDevice(itemViewModel))
				{
					if (itemViewModel.MobileVersionInfo.ProjectVersion > currentProjectVersion)
					{
						itemViewModel.LoadState = SynchableItemLoadState.Error;
						itemViewModel.ErrorStatus =
							string.Format(
								"This project is not compatible with this version of the {0}. Please update to the newest version of {0} to use the project.",
								Resources.ProductName);
						return;
					}
					if (itemViewModel.MobileVersionInfo.ProjectVersion < currentProjectVersion)
					{
						itemViewModel.LoadState = SynchableItemLoadState.MobileUpdateRequired;
					}
				}
			}
		}

		/// <summary>
		/// A null context, from the parameterless StartSynchronizationCheck, fails the type test
		/// and falls through to the whole list. _viewmodels is read when the callback runs, not
		/// when it was queued.
		/// </summary>
		private void CheckSynchronization(object context)
		{
			if (context is T)
			{
				CheckProjectSynchronization(context as T);
				return;
			}
			CheckProjectSynchronization(_viewmodels);
		}

		private void DeleteDesktopItem(T itemViewModel)
		{
			var desktopInternalPath = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
			// Recursive delete of the item's whole internal directory, including its info,
			// version, backup and lock files.
			_localDirectory.Delete(desktopInternalPath, true);
		}

		private void DeleteMobileItem(T itemViewModel)
		{
			var mobileInternalPath = _itemLocator.GetItemDirectoryPath(MobileItemsDirectory, itemViewModel.ItemId);
			// Same recursive delete, performed through the device's file system.
			MobileDevice.FileSystem.Directory.Delete(mobileInternalPath, true);
		}

		private void FindProjects(object context)
		{
			// Items are organized before listing so that GetItems sees the organized layout on
			// both sides.
			OrganizeProjects();
			_viewmodels = GetItems();
			// false tells listeners that sync states are not yet known; the new view models are
			// still Loading with busy text until a synchronization check runs.
			NotifyProjectsListChanged(false);
		}

		/// <summary>
		/// Builds view models from the desktop folder first, then merges in the device folder when
		/// a device is present. For each item, a missing item is skipped, an unusable one is marked
		/// Error, and a locked one is marked InUse. A mobile item whose id matches a desktop one
		/// becomes Both instead of a second entry.
		/// </summary>
		private List<T> GetItems()
		{
			var itemViewModels = new List<T>();

			List<string> projectDirectories = _itemLocator.GetItemDirectories(DesktopItemsDirectory, _localDirectory);
			foreach (var projectDirectory in projectDirectories)
			{
				var itemId = _itemLocator.GetItemIdFromItemDirectoryName(projectDirectory);
				var itemName = _itemLocator.GetItemNameFromItemFileName(projectDirectory, _localDirectory);
				var projectViewModel = new T
				                       	{
				                       		LoadState = SynchableItemLoadState.Loading,
				                       		StorageLocation = SynchableItemStorageLocation.Desktop,
				                       		BusyStatus = "Determining synchronization status...",
				                       		ItemName = itemName,
				                       		ItemId = itemId
				                       	};
				try
				{
					_localItemOrganizer.VerifyItemSanity(projectDirectory);
				} catch (ProjectMissingException)
				{
					continue;
				} catch (ProjectUnusableException)
				{
					projectViewModel.LoadState = SynchableItemLoadState.Error;
				} catch (ItemLockedException itemLocked)
				{
					projectViewModel.LoadState = SynchableItemLoadState.InUse;
					projectViewModel.LockedUser = itemLocked.User;
				}
				itemViewModels.Add(projectViewModel);
			}

			if (MobileDevice.DeviceAvailable)
			{
				List<string> remoteProjectDirectories;
				try
				{
					remoteProjectDirectories = _itemLocator.GetItemDirectories(MobileItemsDirectory,
					                                                           MobileDevice.FileSystem.Directory);
				}
				catch (JSRapiException jsRapiException)
				{
					ErrorLogger.Error(jsRapiException.Message, jsRapiException);
					remoteProjectDirectories = new List<string>();
				}
				foreach (var remoteProjectDirectory in remoteProjectDirectories)
				{
					var itemId = _itemLocator.GetItemIdFromItemDirectoryName(remoteProjectDirectory);
					// This reserved id is excluded from the item list.
					if (itemId == ReservedGuids.HandheldPartsCatalog)
						continue;
					var loadState = SynchableItemLoadState.Loading;
					try
					{
						RemoteSynchableItemOrganizer<TU> organizer =
							RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
						organizer.VerifyItemSanity(remoteProjectDirectory);
					} catch (ProjectMissingException)
					{
						continue;
					} catch (ProjectUnusableException)
					{
						loadState = SynchableItemLoadState.Error;
					} catch (ItemLockedException)
					{
						loadState = SynchableItemLoadState.InUse;
					} catch (JSRapiException)
					{
						loadState = SynchableItemLoadState.Error;
					}
					// On a merge the mobile check result overwrites the desktop LoadState.
					// Example: desktop Loading with mobile unusable gives Both with Error.
					// LockedUser is set on every merge, not only when the item is locked.
					var itemViewModel = itemViewModels.Find(v => v.ItemId == itemId);
					if (itemViewModel != null)
					{
						itemViewModel.StorageLocation = SynchableItemStorageLocation.Both;
						itemViewModel.LoadState = loadState;
						itemViewModel.LockedUser = "Aspect Mobile";
						continue;
					}
					var itemName = _itemLocator.GetItemNameFromItemFileName(remoteProjectDirectory,
					                                                        MobileDevice.FileSystem.Directory);
					var projectViewModel = new T
					                       	{
					                       		LoadState = loadState,
					                       		StorageLocation = SynchableItemStorageLocation.Mobile,
					                       		BusyStatus = "Determining synchronization status...",
					                       		ItemName = itemName,
					                       		ItemId = itemId
					                       	};
					itemViewModels.Add(projectViewModel);
				}
			}
			return itemViewModels;
		}

		/// <summary>
		/// Takes the base organizer type, so the same helper reads info files through the desktop
		/// organizer and through a remote organizer.
		/// </summary>
		private TU GetProjectInfo(SynchableItemOrganizer<TU> itemOrganizer, T itemViewModel, string projectsDirectory)
		{
			var projectInternalDirectory = _itemLocator.GetItemDirectoryPath(projectsDirectory, itemViewModel.ItemId);
			var projectInfo = itemOrganizer.GetItemInfoFromItemInfoFile(projectInternalDirectory);
			return projectInfo;
		}

		/// <summary>
		/// Same lookup as GetProjectInfo, but reads the version info file.
		/// </summary>
		private ProjectVersionInfo GetProjectVersionInfo(SynchableItemOrganizer<TU> itemOrganizer, T itemViewModel, string projectsDirectory)
		{
			var projectInternalDirectory = _itemLocator.GetItemDirectoryPath(projectsDirectory, itemViewModel.ItemId);
			var projectInfo = itemOrganizer.GetItemVersionInfoFromItemVersionInfoFile(projectInternalDirectory);
			return projectInfo;
		}

		/// <summary>
		/// Skips items marked InUse or Error. Desktop info is preferred; the mobile info is loaded
		/// into the view model only when there is no desktop copy. The per-side edit dates and
		/// version infos are recorded for CheckForUpdates, CheckProjectVersion and CanSynchronize.
		/// </summary>
		private void LoadViewModel(T viewModel)
		{
			if (viewModel.LoadState == SynchableItemLoadState.InUse || viewModel.LoadState == SynchableItemLoadState.Error) return;
			var loadedInfo = false;
			if (ExistsOnDesktop(viewModel))
			{
				TU itemInfo = GetProjectInfo(_localItemOrganizer, viewModel, DesktopItemsDirectory);
				viewModel.LoadItemInfo(itemInfo);
				loadedInfo = true;
				viewModel.DesktopLastEditedDate = itemInfo.LastEditedDate;
				var versionInfo = GetProjectVersionInfo(_localItemOrganizer, viewModel, DesktopItemsDirectory);
				viewModel.DesktopVersionInfo = versionInfo;
			}
			if (ExistsOnMobileDevice(viewModel))
			{
				var organizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
				var itemInfo = GetProjectInfo(organizer, viewModel, MobileItemsDirectory);
				if (!loadedInfo)
					viewModel.LoadItemInfo(itemInfo);
				viewModel.MobileLastEditedDate = itemInfo.LastEditedDate;
				var versionInfo = GetProjectVersionInfo(organizer, viewModel, MobileItemsDirectory);
				viewModel.MobileVersionInfo = versionInfo;
			}
			// Set unconditionally; later steps in CheckProjectSynchronization may replace it.
			viewModel.LoadState = SynchableItemLoadState.Loaded;
		}

		/// <summary>
		/// The flag tells listeners whether the items already have their sync states: false after a
		/// search, true after a delete.
		/// </summary>
		private void NotifyProjectsListChanged(bool itemsSyncChecked)
		{
			if (ItemsListChanged != null)
				ItemsListChanged(this, new ItemsListChangedEventArgs(itemsSyncChecked));
		}

		private void OrganizeProjects()
		{
			_localItemOrganizer.OrganizeItems(DesktopItemsDirectory);
			// The device side is organized only when a device is present, so a search with no
			// device lists desktop items only.
			if (MobileDevice.DeviceAvailable)
			{
				RemoteSynchableItemOrganizer<TU> organizer =
					RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
				organizer.OrganizeItems(MobileItemsDirectory);
			}
		}

		/// <summary>
		/// The finally block clears the sync flag whatever happens, including for a null or non-T
		/// context.
		/// </summary>
		private void StartSync(object context)
		{
			try {
				if (context == null)
					return;
				if (context is T)
				{
					SyncItem(context as T);
					return;
				}
			} finally
			{
				_currentlySynching = false;
			}
		}

		/// <summary>
		/// Runs CheckSanity first and does nothing for items that are already Synchronized, InUse
		/// or Error. Otherwise it takes the "open.lock" file in the desktop internal directory,
		/// dispatches on SyncState, and releases the lock on success and on failure.
		/// </summary>
		private void SyncItem(T itemViewModel)
		{
			if (itemViewModel == null)
				throw new ArgumentNullException("itemViewModel");
			CheckSanity(itemViewModel);
			if (itemViewModel.SyncState == SynchableItemSyncState.Synchronized || itemViewModel.LoadState == SynchableItemLoadState.InUse ||
			    itemViewModel.LoadState == SynchableItemLoadState.Error)
				return;
			var desktopInternalPath = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
			// A mobile-only item has no desktop directory yet, and the lock file needs one.
			if (!Directory.Exists(desktopInternalPath)) Directory.CreateDirectory(desktopInternalPath);
			var lockFile = LockFile.GetLock(Path.Combine(desktopInternalPath, "open.lock"), FileEx.Default);
			// If the lock cannot be obtained the sync silently does not start.
			if (lockFile.Failed || lockFile.LockFile == null) return;
			// An abandoned lock that was not reclaimed has its handle closed before the sync
			// continues.
			if (lockFile.Abandoned && !lockFile.Reclaimed && lockFile.LockFile != null)
				lockFile.LockFile.Close();
			if (lockFile.LockFile == null) return;
			try
			{
				itemViewModel.LoadState = SynchableItemLoadState.Synchronizing;
				itemViewModel.BusyStatus = "Synchronizing...";
				switch (itemViewModel.SyncState)
				{
					case SynchableItemSyncState.UpdateAvailableForBoth:
						SyncBothItems(itemViewModel);
						break;
					case SynchableItemSyncState.UpdateAvailableForMobile:
						SyncDesktopToMobile(itemViewModel);
						break;
					case SynchableItemSyncState.UpdateAvailableForDesktop:
						SyncMobileToDesktop(itemViewModel);
						break;
					// Any other sync state is treated as nothing to do and marked Synchronized.
					default:
						itemViewModel.SyncState = SynchableItemSyncState.Synchronized;
						itemViewModel.LoadState = SynchableItemLoadState.Loaded;
						break;
				}
				lockFile.LockFile.Delete();
				// Runs again after the sync so that lock or damage found in the new files is
				// reflected in the view model.
				CheckSanity(itemViewModel);
			} catch (Exception exception)
			{
				lockFile.LockFile.Delete();
				ErrorLogger.Error(exception.Message, exception);
				itemViewModel.LoadState = SynchableItemLoadState.Error;
				itemViewModel.ErrorStatus = "An error occurred while attempting to synchronize.";
			}
		}

		/// <summary>
		/// Upgrades the desktop item in place. It takes a backup and sync lock, deprovisions the
		/// file through the subclass, upgrades it through the organizer, drops the backup and lock,
		/// and rewrites the info file. If any step throws, the backup and lock remain for
		/// UpdateProject's CheckSanity to examine.
		/// </summary>
		private void UpdateDesktopItem(T itemViewModel)
		{
			var currentInternalPath = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
			var currentFilePath = _itemLocator.GetItemPath(currentInternalPath, itemViewModel.ItemName);

			_localItemOrganizer.CreateBackup(currentInternalPath, itemViewModel.ItemName);
			_localItemOrganizer.CreateSyncLockFile(currentInternalPath);
			DeprovisionItem(currentFilePath);
			_localItemOrganizer.UpgradeItem(DesktopItemsDirectory, itemViewModel.ItemInfo);
			_localItemOrganizer.RemoveBackupFile(currentInternalPath);
			_localItemOrganizer.RemoveSyncLockFile(currentInternalPath);
			//messy, but need to store new dates
			_localItemOrganizer.CreateItemInfoFile(currentInternalPath, itemViewModel.ItemInfo);
		}

		/// <summary>
		/// Writes the new info to every side the item is stored on, then loads it into the view
		/// model. The view model's LastEditedDate is then copied back into the caller's info
		/// object.
		/// </summary>
		private void UpdateItemInfo(object context)
		{
			try {
				var payload = context as ItemInfoUpdatePayload;
				if (payload != null)
				{
					try {
						payload.ItemViewModel.LoadState = SynchableItemLoadState.Synchronizing;
						if (payload.ItemViewModel.StorageLocation == SynchableItemStorageLocation.Desktop ||
						    payload.ItemViewModel.StorageLocation == SynchableItemStorageLocation.Both)
						{
							payload.ItemViewModel.BusyStatus = "Updating desktop...";
							_localItemOrganizer.UpdateItemInfo(DesktopItemsDirectory, payload.ItemInfo);
						}
						if (payload.ItemViewModel.StorageLocation == SynchableItemStorageLocation.Mobile ||
						    payload.ItemViewModel.StorageLocation == SynchableItemStorageLocation.Both)
						{
							payload.ItemViewModel.BusyStatus = "Updating mobile...";
							var remoteOrganizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<TU>(MobileDevice);
							remoteOrganizer.UpdateItemInfo(MobileItemsDirectory, payload.ItemInfo);
						}
						payload.ItemViewModel.LoadItemInfo(payload.ItemInfo);
						payload.ItemInfo.LastEditedDate = payload.ItemViewModel.LastEditedDate;
						payload.ItemViewModel.LoadState = SynchableItemLoadState.Loaded;
					} catch (Exception exception)
					{
						ErrorLogger.Error(exception.Message, exception);
						payload.ItemViewModel.LoadState = SynchableItemLoadState.Error;
						payload.ItemViewModel.ErrorStatus =
							"An error occurred while attempting to complete the edit. Click refresh and try editing again.";
					}
				}
			} finally
			{
				// Cleared even when the payload is missing or an exception escapes, so a failed
				// edit does not leave the manager blocked.
				_currentlySynching = false;
			}
		}

		private void UpdateProject(object context)
		{
			try
			{
				// Already set by StartProjectUpdate; the finally block clears it whether or not
				// the context was a T.
				_currentlyUpdating = true;
				if (context is T)
				{
					UpdateProject(context as T);
				}
			}
			finally
			{
				_currentlyUpdating = false;
			}
		}

		/// <summary>
		/// Writes a blank item built from itemInfo to itemFile; SyncDesktopToMobile uses it as the
		/// synchronization target.
		/// </summary>
		protected abstract void CreateEmptyItem(string itemFile, TU itemInfo);

		/// <summary>
		/// Strips the data from the item file at the given path; SyncMobileToDesktop and
		/// UpdateDesktopItem call it before provisioning or upgrading.
		/// </summary>
		protected abstract void DeprovisionItem(string itemFile);

		/// <summary>
		/// The version every side is compared against in CheckProjectVersion and UpdateProject.
		/// </summary>
		protected abstract SchemaVersion GetCurrentItemVersion();

		/// <summary>
		/// Creates the item on disk; CreateNewItem adds a view model only when this returns true.
		/// </summary>
		protected abstract bool PerformNewItemCreation(TU itemInfo);

		/// <summary>
		/// The last gate in CanSynchronize, reached only after every base check has passed.
		/// </summary>
		protected virtual bool CanSynchronizeOverride(T viewModel)
		{
			return true;
		}
		#region Nested type: ItemInfoUpdatePayload

		/// <summary>
		/// Bundles the info and view model, because QueueUserWorkItem passes a single state object
		/// to the worker.
		/// </summary>
		private class ItemInfoUpdatePayload
		{
			public ItemInfoUpdatePayload(TU itemInfo, T itemViewModel)
			{
				ItemInfo = itemInfo;
				ItemViewModel = itemViewModel;
			}

			public TU ItemInfo { get; private set; }
			public T ItemViewModel { get; private set; }
		}

		#endregion
	}
}
