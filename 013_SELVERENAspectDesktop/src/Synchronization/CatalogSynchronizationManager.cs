/*
 * Catalog-specific steps for the generic desktop/mobile item synchronization: creating empty SqlCe
 * catalog files, reporting the current schema version, removing sync provisioning, and copying a
 * catalog file in one direction or the other. Each copy path updates the view model's busy text
 * and its sync, load and storage-location states, and logs any exception and marks the item as
 * errored instead of rethrowing. A sync of both sides runs the desktop-to-mobile copy. Before a
 * sync starts, the stored desktop and mobile licenses are both checked, and a missing or Free
 * license on either side blocks it with a dialog.
 */
namespace SELVEREN.Aspect.Desktop.Synchronization
{
  using System;

  using SELVEREN.Aspect.Desktop.ViewModels;
  using SELVEREN.Aspect.Desktop.Views;
  using SELVEREN.Aspect.Features.Catalog;
  using SELVEREN.Aspect.Synchronization;
  using SELVEREN.Common.Logging;
  using SELVEREN.MobileBridge.MobileDevice;
  using SELVEREN.Common.Data.SqlCe;
  using DataStorage.SqlCe.Catalog;
  using Common.Data.Schema;
  using DataStorage.SqlCe.Project;
  using Common.Licensing;

  /// <summary>
  /// Manages synchronization of <c>Catalog</c> data.
  /// </summary>
  public class CatalogSynchronizationManager : ItemSynchronizationManager<CatalogViewModel, CatalogInfo>
  {
    /// <summary>
    /// Desktop and mobile license sources, read only by ValidateStartItemSync.
    /// </summary>
    private readonly LicenseProvider<AspectLicense> _licenseProvider;
    private readonly LicenseProvider<AspectLicense> _mobileLicenseProvider;

    public CatalogSynchronizationManager(string desktopItemsDirectory, string mobileItemsDirectory, IMobileDevice mobileDevice, LicenseProvider<AspectLicense> licenseProvider, LicenseProvider<AspectLicense> mobileLicenseProvider)
      : base(desktopItemsDirectory, mobileItemsDirectory, mobileDevice)
    {
      _licenseProvider = licenseProvider;
      _mobileLicenseProvider = mobileLicenseProvider;
    }

    #region Overrides of ItemSynchronizationManager

    protected override void CreateEmptyItem(string itemFile, CatalogInfo catalogInfo)
    {
      var creator = new SqlCePartCatalogCreator();
      creator.CreateEmptyPartCatalog(itemFile, catalogInfo);
    }

    /// <summary>
    /// Returns false only for a DatabaseException; any other exception from catalog creation
    /// propagates to the caller.
    /// </summary>
    protected override bool PerformNewItemCreation(CatalogInfo itemInfo)
    {
      try
      {
        CatalogFactory.CreateCatalog(itemInfo, Aspect.Projects.StorageEngine.SqlCe);
        return true;
      }
      catch (Common.Data.DatabaseException)
      {
        return false;
      }
    }

    protected override SchemaVersion GetCurrentItemVersion()
    {
      return SqlCeCatalogStorage.CurrentVersion;
    }

    protected override void DeprovisionItem(string itemFile)
    {
      // The using block disposes the storage even if deprovisioning throws; the connection pool is
      // opened first so the provisioner has a live connection.
      using (var catalogStorage = new SqlCeCatalogStorage(itemFile))
      {
        catalogStorage.OpenConnectionPool();

        var provisioner = new SqlCePartCatalogFullSyncProvisioner();
        provisioner.Deprovision(catalogStorage);
      }
    }
    /// <summary>
    /// The mobile device has the latest version of the project.
    /// </summary>
    protected override void SyncMobileToDesktop(CatalogViewModel projectViewModel)
    {
      // The desktop and mobile paths follow the same layout: a directory per ItemId under each
      // root, holding a file named by ItemName.
      string directory = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, projectViewModel.ItemId);
      string mobileDirectory = _itemLocator.GetItemDirectoryPath(MobileItemsDirectory, projectViewModel.ItemId);
      string projectFile = _itemLocator.GetItemPath(directory, projectViewModel.ItemName);
      string mobileProjectFile = _itemLocator.GetItemPath(mobileDirectory, projectViewModel.ItemName);

      try
      {
        projectViewModel.BusyStatus = "Copying to the desktop...";

        // Create the desktop's project directory
        _localItemOrganizer.OrganizeNewItemDirectory(DesktopItemsDirectory, projectViewModel.ItemId);

        // Add a special 'lock' file so we can tell if the project wasn't correctly transferred.
        _localItemOrganizer.CreateSyncLockFile(directory);

        // Copy the project file from the mobile device.
        MobileDevice.Transport.CopyFileFromMobileDevice(mobileProjectFile, projectFile);

        // Project was successfully transferred; remove the 'lock' file.
        _localItemOrganizer.RemoveSyncLockFile(directory);

        // Add or update this projects entry in the project info file.
        _localItemOrganizer.CreateItemInfoFile(directory, projectViewModel.ItemInfo);

        // These states are set only after the copy and the info file have both succeeded, so a
        // failure part way through never reports the item as synchronized.
        projectViewModel.SyncState = SynchableItemSyncState.Synchronized;
        projectViewModel.StorageLocation = SynchableItemStorageLocation.Both;

        projectViewModel.BusyStatus = string.Empty;
      }
      catch (Exception ex)
      {
        // The error is logged and recorded on the view model rather than rethrown, so the caller
        // sees the failure only through LoadState and ErrorStatus.
        ErrorLogger.Error(ex.Message, ex);
        projectViewModel.LoadState = SynchableItemLoadState.Error;
        projectViewModel.ErrorStatus = "An error occurred while attempting to synchronize.";
      }
      finally
      {
        // A successful run ends as Loaded, while a run that reached the catch keeps its Error
        // state.
        if (projectViewModel.LoadState != SynchableItemLoadState.Error)
          projectViewModel.LoadState = SynchableItemLoadState.Loaded;
      }
    }

    /// <summary>
    /// The desktop has the latest version of the project.
    /// </summary>
    protected override void SyncDesktopToMobile(CatalogViewModel itemViewModel)
    {
      try
      {
        itemViewModel.BusyStatus = "Copying to the mobile device...";

        string directory = _itemLocator.GetItemDirectoryPath(DesktopItemsDirectory, itemViewModel.ItemId);
        string projectFile = _itemLocator.GetItemPath(directory, itemViewModel.ItemName);

        ProjectVersionInfo versionInfo;
        // The catalog is opened only to read its version info and is disposed before the file is
        // sent, so the file is not held open during the transfer.
        using (var project = new SqlCeCatalog(projectFile))
        {
          project.Open();
          versionInfo = project.GetProjectVersionInfo();
        }

        itemViewModel.BusyStatus = "Copying to mobile device...";

        // The organizer is obtained for this device; UpdateRemoteItem gets the local file, the
        // mobile root, the item info and the version read above.
        RemoteSynchableItemOrganizer<CatalogInfo> remoteOrganizer = RemoteSynchableItemOrganizerFactory.GetRemoteOrganizer<CatalogInfo>(MobileDevice);
        remoteOrganizer.UpdateRemoteItem(projectFile, MobileItemsDirectory, itemViewModel.ItemInfo, versionInfo);

        itemViewModel.SyncState = SynchableItemSyncState.Synchronized;
        itemViewModel.LoadState = SynchableItemLoadState.Loaded;
        itemViewModel.StorageLocation = SynchableItemStorageLocation.Both;
      }
      catch (Exception ex)
      {
        ErrorLogger.Error(ex.Message, ex);
        itemViewModel.LoadState = SynchableItemLoadState.Error;
        itemViewModel.ErrorStatus = "An error occurred while attempting to synchronize.";
      }
      finally
      {
        if (itemViewModel.LoadState != SynchableItemLoadState.Error)
          itemViewModel.LoadState = SynchableItemLoadState.Loaded;
      }
    }

    /// <summary>
    /// Both directions are handled by the desktop-to-mobile copy, so the desktop file overwrites
    /// the mobile copy.
    /// </summary>
    protected override void SyncBothItems(CatalogViewModel itemViewModel)
    {
      // There is no difference between 'sending to mobile' and 'syncing both' at this time.
      SyncDesktopToMobile(itemViewModel);
    }

    protected override bool ValidateStartItemSync(CatalogViewModel itemViewModel)
    {
      AspectLicense license = _licenseProvider.GetStoredLicense();
      var mobileLicense = _mobileLicenseProvider.GetStoredLicense();
      // Sync is allowed only when both licenses exist and neither is Free; for example, a paid
      // desktop license with no stored mobile license still fails the check.
      if (license == null || license.ProductLevel == AspectProductLevel.Free || mobileLicense == null || mobileLicense.ProductLevel == AspectProductLevel.Free)
      {
        var freeVersionWarningMessageWindow = new FreeVersionMessageWindow();
        // ShowDialog blocks until the user closes the warning, and the sync is refused afterwards.
        freeVersionWarningMessageWindow.ShowDialog();
        return false;
      }

      return true;
    }
  }
  #endregion
}
