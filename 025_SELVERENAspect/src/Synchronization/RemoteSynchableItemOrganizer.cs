/*
 * Base for organizers whose items live on a mobile device: each operation copies a device file
 * into a local temporary file or directory, runs a subclass hook on it, and copies results back,
 * deleting the local copy in a finally block. Device-side checks and deletions go through the
 * injected file and directory providers, while the static File and Directory calls act on the
 * local machine. UpdateRemoteItem is the common write path: it clears old descriptor files, places
 * backup and lock markers, uploads the item, rewrites both descriptors and then removes the
 * markers.
 */
using System;
using System.IO;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.MobileBridge.MobileDevice;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Synchronization
{
    public abstract class RemoteSynchableItemOrganizer<T> : SynchableItemOrganizer<T>
        where T : SynchableItemInfo
    {
        /// <summary>
        /// Rejects a null transport; the file and directory providers go to the base constructor.
        /// </summary>
        protected RemoteSynchableItemOrganizer(IMobileDeviceTransport mobileDeviceTransport, IFile fileProvider, IDirectory directoryProvider)
            : base (fileProvider, directoryProvider)
        {
            if (mobileDeviceTransport == null)
            {
                throw new ArgumentNullException("mobileDeviceTransport");
            }

            this.MobileDeviceTransport = mobileDeviceTransport;
        }

        public override void CreateItemInfoFile(string itemDirectory, T itemInfo)
        {
            // The temporary file sits directly in the temp folder under a random name;
            // System.IO.File here refers to the local disk, not the device.
            string localInfoFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            // The device path is built from the item's Name, so a descriptor created after a
            // rename already uses the new name.
            string mobileInfoFile = LocatorService.GetItemInfoPath(itemDirectory, itemInfo.Name);

            try
            {
                // The subclass serializes the info locally; the upload overwrites any descriptor
                // already on the device, and the finally block removes the local file even when
                // the upload fails.
                this.InsertItemInfoIntoItemInfoFile(localInfoFile, itemInfo);

                // Copy new item file to the mobile item directory
                this.MobileDeviceTransport.CopyFileToMobileDevice(localInfoFile, mobileInfoFile, overwrite: true);
            }
            finally
            {
                // Delete the temporary file
                if (File.Exists(localInfoFile))
                {
                    File.Delete(localInfoFile);
                }
            }
        }

        public override void CreateItemVersionInfoFile(string itemDirectory, string itemName, ProjectVersionInfo itemVersionInfo)
        {
            // Same local-write-then-upload pattern as CreateItemInfoFile, applied to the version
            // descriptor.
            string localInfoFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string mobileInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, itemName);

            try
            {
                this.InsertItemVersionIntoItemVersionInfoFile(localInfoFile, itemVersionInfo);

                // Copy new item file to the mobile item directory
                this.MobileDeviceTransport.CopyFileToMobileDevice(localInfoFile, mobileInfoFile, overwrite: true);
            }
            finally
            {
                // Delete the temporary file
                if (File.Exists(localInfoFile))
                {
                    File.Delete(localInfoFile);
                }
            }
        }

        public override T GetItemInfoFromItemInfoFile(string itemDirectory)
        {
            // The device descriptor is found by searching the item directory through the provider,
            // not by building a name, so it works without knowing the item name.
            string mobileInfoFile = LocatorService.GetItemInfoPath(itemDirectory, this.DirectoryProvider);
            string localInfoFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            try
            {
                this.MobileDeviceTransport.CopyFileFromMobileDevice(mobileInfoFile, localInfoFile);

                // Extract information from item
                T result = this.ExtractItemInfoFromItemInfoFile(localInfoFile);

                return result;
            }
            finally
            {
                // Delete the temporary file
                if (File.Exists(localInfoFile))
                {
                    File.Delete(localInfoFile);
                }
            }
        }

        public override ProjectVersionInfo GetItemVersionInfoFromItemVersionInfoFile(string itemDirectory)
        {
            // Located by search like the info descriptor, then downloaded and parsed locally.
            string mobileInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, this.DirectoryProvider);
            string localInfoFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            try
            {
                this.MobileDeviceTransport.CopyFileFromMobileDevice(mobileInfoFile, localInfoFile);

                // Extract Version ID from item
                ProjectVersionInfo result = this.ExtractItemVersionInfoFromItemVersionInfoFile(localInfoFile);

                return result;
            }
            finally
            {
                // Delete the temporary file
                if (File.Exists(localInfoFile))
                {
                    File.Delete(localInfoFile);
                }
            }
        }

        public override void UpdateItemInfo(string itemsDirectory, T itemInfo)
        {
            // A fresh random directory holds the downloaded item file; the whole directory is
            // deleted at the end.
            string directoryPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string filePath = Path.Combine(directoryPath, Path.GetRandomFileName());
            if (!Directory.Exists(directoryPath))
            {
                Directory.CreateDirectory(directoryPath);
            }

            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            string itemPath = LocatorService.GetItemPath(itemDirectory, this.DirectoryProvider);

            // The current name comes from the device file name; for example a file Survey.ext with
            // itemInfo.Name "Survey 2" takes the rename branch, while matching names skip it.
            string oldItemName = Path.GetFileNameWithoutExtension(itemPath);
            if (oldItemName != itemInfo.Name)
            {
                #region Item Info File

                // Remove ItemInfo XML File.
                String infoFilePath = LocatorService.GetItemInfoPath(itemDirectory, this.DirectoryProvider);
                // Both descriptors are removed before renaming, so no file under the old name is
                // left behind.
                if (this.FileProvider.Exists(infoFilePath))
                {
                    this.FileProvider.Delete(infoFilePath);
                }

                #endregion

                #region Item Version Info File

                // Remove Item Version Info File.
                string versionFilePath = LocatorService.GetItemVersionInfoPath(itemDirectory, this.DirectoryProvider);
                if (this.FileProvider.Exists(versionFilePath))
                {
                    this.FileProvider.Delete(versionFilePath);
                }

                #endregion

                this.RenameItemFile(itemDirectory, itemInfo);
            }

            // Copy item file from device to computer
            string mobileItemPath = LocatorService.GetItemPath(itemDirectory, this.DirectoryProvider);
            this.MobileDeviceTransport.CopyFileFromMobileDevice(mobileItemPath, filePath);

            try
            {
                // The info is written into the local copy first, so the version info read next
                // reflects the updated file.
                this.InsertItemInfoIntoItemFile(filePath, itemInfo);

                ProjectVersionInfo itemVersionInfo = this.ExtractItemVersionInfoFromItemFile(filePath);

                // Pushes the modified local copy and fresh descriptors back to the device through
                // the common write path.
                this.UpdateRemoteItem(filePath, itemsDirectory, itemInfo, itemVersionInfo);
            }
            finally
            {
                if (Directory.Exists(directoryPath))
                {
                    Directory.Delete(directoryPath, true);
                }
            }
        }

        public override void UpgradeItem(string itemsDirectory, T itemInfo)
        {
            // Same temporary-directory layout as UpdateItemInfo.
            string directoryPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string filePath = Path.Combine(directoryPath, Path.GetRandomFileName());
            if (!Directory.Exists(directoryPath))
            {
                Directory.CreateDirectory(directoryPath);
            }

            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);

            // Copy item file from device to computer
            string mobileItemPath = LocatorService.GetItemPath(itemDirectory, this.DirectoryProvider);
            this.MobileDeviceTransport.CopyFileFromMobileDevice(mobileItemPath, filePath);

            // Remove ItemVersionInfo XML File.
            String versionFilePath = LocatorService.GetItemVersionInfoPath(itemDirectory, this.DirectoryProvider);
            // The old version descriptor is deleted before upgrading, since the upgrade produces
            // new version info.
            if (this.FileProvider.Exists(versionFilePath))
            {
                this.FileProvider.Delete(versionFilePath);
            }

            try
            {
                // Calls the subclass's single-argument overload, which upgrades the local copy and
                // returns its new version info.
                ProjectVersionInfo itemVersionInfo = this.UpgradeItem(filePath);

                this.UpdateRemoteItem(filePath, itemsDirectory, itemInfo, itemVersionInfo);

                // Create item version information
                this.CreateItemVersionInfoFile(itemDirectory, itemInfo.Name, itemVersionInfo);
            }
            finally
            {
                if (Directory.Exists(directoryPath))
                {
                    Directory.Delete(directoryPath, true);
                }
            }
        }

        public void UpdateRemoteItem(string localItemFile, string mobileItemsDirectory, T itemInfo, ProjectVersionInfo itemVersionInfo)
        {
            // Makes sure the item directory exists first; subclasses may add folders there, such
            // as the project organizer's Basemap folder.
            this.OrganizeNewItemDirectory(mobileItemsDirectory, itemInfo.Id);
            string mobileItemDirectory = LocatorService.GetItemDirectoryPath(mobileItemsDirectory, itemInfo.Id);

            // The target file path is built from Name rather than looked up, so the upload lands
            // under the current name.
            string mobileItemFile = LocatorService.GetItemPath(mobileItemDirectory, itemInfo.Name);

            // Remove ItemInfo XML File.
            string mobileInfoFile = LocatorService.GetItemInfoPath(mobileItemDirectory, this.DirectoryProvider);
            // Each deletion is skipped when the lookup yields null or empty or the file is not on
            // the device.
            if (!string.IsNullOrEmpty(mobileInfoFile) && this.FileProvider.Exists(mobileInfoFile))
            {
                this.FileProvider.Delete(mobileInfoFile);
            }

            // Remove Item Version Info File.
            string mobileVersionInfoFile = LocatorService.GetItemVersionInfoPath(mobileItemDirectory, this.DirectoryProvider);
            if (!string.IsNullOrEmpty(mobileVersionInfoFile) && this.FileProvider.Exists(mobileVersionInfoFile))
            {
                this.FileProvider.Delete(mobileVersionInfoFile);
            }

            // Backup and lock markers are placed before overwriting the item file on the device.
            this.CreateBackup(mobileItemDirectory, itemInfo.Name);

            this.CreateSyncLockFile(mobileItemDirectory);

            // Copy new item file to the mobile item directory
            this.MobileDeviceTransport.CopyFileToMobileDevice(localItemFile, mobileItemFile, overwrite: true);

            // Create ItemInfo XML File.
            this.CreateItemInfoFile(mobileItemDirectory, itemInfo);

            // Create ItemVersionInfo XML File.
            this.CreateItemVersionInfoFile(mobileItemDirectory, itemInfo.Name, itemVersionInfo);

            // The lock is removed before the backup; there is no finally block, so an exception
            // partway leaves both markers on the device.
            this.RemoveSyncLockFile(mobileItemDirectory);
            this.RemoveBackupFile(mobileItemDirectory);
        }

        /// <summary>
        /// Downloads the item into a fresh temporary directory, parses it, and removes the
        /// directory afterwards.
        /// </summary>
        protected override T GetItemInfo(string itemFile)
        {
            // Create an temporary item directory
            string directoryPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            // Unlike the other helpers, the local copy keeps the item's file name without
            // extension instead of a random one.
            string filePath = Path.Combine(directoryPath, Path.GetFileNameWithoutExtension(itemFile));
            if (!Directory.Exists(directoryPath))
            {
                Directory.CreateDirectory(directoryPath);
            }

            // Copy item file from device to computer
            this.MobileDeviceTransport.CopyFileFromMobileDevice(itemFile, filePath);

            try
            {
                // Extract information from item
                T result = this.ExtractItemInfoFromItemFile(filePath);
                // When extraction reports JustUpgraded, the local file is uploaded over the device
                // copy so the device keeps the upgraded file; a null result skips this.
                if (result != null && result.JustUpgraded)
                {
                    this.MobileDeviceTransport.CopyFileToMobileDevice(filePath, itemFile, overwrite: true);
                }

                return result;
            }
            finally
            {
                // Delete the temporary directory
                if (Directory.Exists(directoryPath))
                {
                    Directory.Delete(directoryPath, true);
                }
            }            
        }

        /// <summary>
        /// Same download-and-parse pattern as GetItemInfo, with a random local name and no upload
        /// back.
        /// </summary>
        protected override ProjectVersionInfo GetItemVersionInfo(string itemFile)
        {
            // Create an temporary item directory
            string directoryPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            string filePath = Path.Combine(directoryPath, Path.GetRandomFileName());
            if (!Directory.Exists(directoryPath))
            {
                Directory.CreateDirectory(directoryPath);
            }

            // Copy item file from device to computer
            this.MobileDeviceTransport.CopyFileFromMobileDevice(itemFile, filePath);

            try
            {
                // Extract Version ID from item
                ProjectVersionInfo result = this.ExtractItemVersionInfoFromItemFile(filePath);

                return result;
            }
            finally
            {
                // Delete the temporary directory
                if (Directory.Exists(directoryPath))
                {
                    Directory.Delete(directoryPath, true);
                }
            }
        }

        /// <summary>
        /// Set once in the constructor and never null afterwards; every device copy in this class
        /// goes through it.
        /// </summary>
        private readonly IMobileDeviceTransport MobileDeviceTransport;
    }
}
