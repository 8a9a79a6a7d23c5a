/*
 * Keeps each synchable item in its own directory, next to an item-info file and a version-info
 * file, and repairs that layout after interrupted work. Paths come from a
 * SynchableItemLocatorService, and disk access goes through the injected IFile and IDirectory
 * providers. Subclasses decide how item info and version data are read from and written into the
 * item file and the info file. OrganizeItems gathers loose item files into per-id directories and
 * renames older extensions. VerifyItemSanity checks the open lock and sync lock, restores or
 * cleans up leftover sync state, then brings the info and version files back in line with the item
 * file.
 */
using System;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect {
    /// <summary>
    /// T must derive from SynchableItemInfo, whose Name and Id drive every file and directory path
    /// built here.
    /// </summary>
    public abstract class SynchableItemOrganizer<T>
        where T : SynchableItemInfo {
        protected readonly IDirectory DirectoryProvider;
        protected readonly IFile FileProvider;
        protected readonly SynchableItemLocatorService<T> LocatorService;
        /// <summary>
        /// One serializer per organizer, shared by the version-info reader and writer.
        /// </summary>
        private readonly IXmlSerializer<ProjectVersionInfo> _versionInfoSerializer = new XmlSerializer<ProjectVersionInfo>();

        /// <summary>
        /// Both providers are required and an ArgumentNullException names whichever is missing; the
        /// locator service is created here rather than passed in.
        /// </summary>
        protected SynchableItemOrganizer(IFile fileProvider, IDirectory directoryProvider) {
            if (fileProvider == null) {
                throw new ArgumentNullException("fileProvider");
            }
            if (directoryProvider == null) {
                throw new ArgumentNullException("directoryProvider");
            }
            FileProvider = fileProvider;
            DirectoryProvider = directoryProvider;
            LocatorService = new SynchableItemLocatorService<T>();
        }

        /// <summary>
        /// The info file path is built from itemInfo.Name, so the name decides the file's name; the
        /// subclass writes its contents.
        /// </summary>
        public virtual void CreateItemInfoFile(string itemDirectory, T itemInfo) {
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, itemInfo.Name);
            InsertItemInfoIntoItemInfoFile(itemInfoFile, itemInfo);
        }

        public virtual void CreateItemVersionInfoFile(string itemDirectory, string itemName, ProjectVersionInfo itemVersion) {
            string itemVersionInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, itemName);
            InsertItemVersionIntoItemVersionInfoFile(itemVersionInfoFile, itemVersion);
        }

        /// <summary>
        /// The info file is found by searching the directory, not by name, so this works before the
        /// item's name is known; parsing errors from the subclass propagate, which GetValidItemInfo
        /// relies on.
        /// </summary>
        public virtual T GetItemInfoFromItemInfoFile(string itemDirectory) {
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, DirectoryProvider);
            return ExtractItemInfoFromItemInfoFile(itemInfoFile);
        }

        public virtual ProjectVersionInfo GetItemVersionInfoFromItemVersionInfoFile(string itemDirectory) {
            string itemVersionInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);
            return ExtractItemVersionInfoFromItemVersionInfoFile(itemVersionInfoFile);
        }

        /// <summary>
        /// Leaves an existing directory as it is and returns the path either way, so calling it
        /// twice for the same id is harmless.
        /// </summary>
        public virtual string OrganizeNewItemDirectory(string itemsDirectory, Guid itemId) {
            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemId);
            if (!DirectoryProvider.Exists(itemDirectory)) {
                DirectoryProvider.CreateDirectory(itemDirectory, true);
            }
            return itemDirectory;
        }

        /// <summary>
        /// Order matters: back up the current file under the new name, touch the sync lock, delete
        /// the original, copy the backup to the new name, then drop the lock and backup. If the
        /// process stops while the lock exists, VerifySyncLock takes the RestoreProject path.
        /// </summary>
        public virtual void RenameItemFile(string itemDirectory, T itemInfo) {
            string itemFile = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);
            string newItemFile = LocatorService.GetItemPath(itemDirectory, itemInfo.Name);
            string itemBackupFile = CreateBackup(itemDirectory, itemInfo.Name);
            CreateSyncLockFile(itemDirectory);
            FileProvider.Delete(itemFile);
            FileProvider.Copy(itemBackupFile, newItemFile, true);
            RemoveSyncLockFile(itemDirectory);
            RemoveBackupFile(itemDirectory);
        }

        /// <summary>
        /// The old info and version files are deleted first, then the item file is updated and both
        /// files are rewritten from what the subclass returns and what it reads back, so they match
        /// the item file rather than the caller's object.
        /// </summary>
        public virtual void UpdateItemInfo(string itemsDirectory, T itemInfo) {
            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            string itemFile = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, DirectoryProvider);
            if (FileProvider.Exists(itemInfoFile)) {
                FileProvider.Delete(itemInfoFile);
            }
            string itemVersionInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);
            if (FileProvider.Exists(itemVersionInfoFile)) {
                FileProvider.Delete(itemVersionInfoFile);
            }
            string tempItemName = System.IO.Path.GetFileNameWithoutExtension(itemFile);
            // Compares the current file name without its extension to the requested name, e.g.
            // file "Roads.ext" with itemInfo.Name "Streets" gives true, and the file is renamed
            // only after the info files are rewritten.
            bool nameChanged = tempItemName != itemInfo.Name;
            T conformedItemInfo = InsertItemInfoIntoItemFile(itemFile, itemInfo);
            CreateItemInfoFile(itemDirectory, conformedItemInfo);
            ProjectVersionInfo conformedItemVersionInfo = ExtractItemVersionInfoFromItemFile(itemFile);
            CreateItemVersionInfoFile(itemDirectory, conformedItemInfo.Name, conformedItemVersionInfo);
            if (nameChanged) {
                RenameItemFile(itemDirectory, itemInfo);
            }
        }

        /// <summary>
        /// Drops the old version file, lets the subclass upgrade the item file, and records the
        /// version it returns under itemInfo.Name.
        /// </summary>
        public virtual void UpgradeItem(string itemsDirectory, T itemInfo) {
            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            string itemFile = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);
            string itemVersionInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);
            if (FileProvider.Exists(itemVersionInfoFile)) {
                FileProvider.Delete(itemVersionInfoFile);
            }
            ProjectVersionInfo conformedItemVersionInfo = UpgradeItem(itemFile);
            CreateItemVersionInfoFile(itemDirectory, itemInfo.Name, conformedItemVersionInfo);
        }

        /// <summary>
        /// Returns an empty string when no item file is found; otherwise the backup is overwritten
        /// if it already exists.
        /// </summary>
        public string CreateBackup(string itemDirectory, string itemName) {
            string itemFile = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);
            if (String.IsNullOrEmpty(itemFile)) {
                return String.Empty;
            }
            string itemBackupFile = LocatorService.GetItemBackupPath(itemDirectory, itemName);
            FileProvider.Copy(itemFile, itemBackupFile, true);
            return itemBackupFile;
        }

        public void CreateSyncLockFile(string itemDirectory) {
            string syncLockFile = LocatorService.GetSyncLockPath(itemDirectory);
            FileProvider.Touch(syncLockFile);
        }

        /// <summary>
        /// Sanitize runs on the file before deserializing it; any deserialization failure reaches
        /// the caller.
        /// </summary>
        public ProjectVersionInfo ExtractItemVersionInfoFromItemVersionInfoFile(string itemVersionFile) {
            ProjectVersionInfo.Sanitize(itemVersionFile);
            return _versionInfoSerializer.Deserialize(itemVersionFile);
        }

        public void InsertItemVersionIntoItemVersionInfoFile(string itemVersionInfoFile, ProjectVersionInfo itemVersion) {
            itemVersion.Serialize(_versionInfoSerializer, itemVersionInfoFile);
        }

        /// <summary>
        /// Loose files are moved first, then ChangeExtensions scans recursively, so it also reaches
        /// item directories.
        /// </summary>
        public void OrganizeItems(string itemsDirectory) {
            MoveLooseProjectFiles(itemsDirectory);
            ChangeExtensions(itemsDirectory);
        }

        /// <summary>
        /// An empty path means no backup was located, and nothing is deleted.
        /// </summary>
        public void RemoveBackupFile(string projectDirectory) {
            string itemBackupFile = LocatorService.GetItemBackupPath(projectDirectory, DirectoryProvider);
            if (!String.IsNullOrEmpty(itemBackupFile) && FileProvider.Exists(itemBackupFile)) {
                FileProvider.Delete(itemBackupFile);
            }
        }

        public void RemoveSyncLockFile(string projectDirectory) {
            string syncLockFile = LocatorService.GetSyncLockPath(projectDirectory);
            if (FileProvider.Exists(syncLockFile)) {
                FileProvider.Delete(syncLockFile);
            }
        }

        /// <summary>
        /// The lock checks run first so that a held lock throws before any file is touched, and a
        /// sync-lock restore happens before the item file is looked up. Missing item gives
        /// ProjectMissingException and unusable info gives ProjectUnusableException; a name
        /// mismatch renames the file, and the version file is rebuilt last.
        /// </summary>
        public void VerifyItemSanity(string itemDirectory) {
            VerifyOpenLock(itemDirectory);
            VerifySyncLock(itemDirectory);
            string itemFile = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);
            if (String.IsNullOrEmpty(itemFile) || !FileProvider.Exists(itemFile)) {
                throw new ProjectMissingException("The item is missing.");
            }
            T validItemInfo = GetValidItemInfo(itemDirectory, itemFile);
            if (validItemInfo == null) {
                throw new ProjectUnusableException("The item info was not valid.");
            }
            string itemName = System.IO.Path.GetFileNameWithoutExtension(itemFile);
            if (itemName != validItemInfo.Name) {
                RenameItemFile(itemDirectory, validItemInfo);
            }
            // Uses the validated name, so a rebuilt version file carries the same name as the item
            // file after any rename.
            VerifyItemVersionFile(itemDirectory, itemFile, validItemInfo.Name);
        }

        /// <summary>
        /// A lingering sync lock means an operation was interrupted, so the item is restored from
        /// backup; without one, only stray partial-sync and backup files are cleared.
        /// </summary>
        public void VerifySyncLock(string itemDirectory) {
            string syncLockFile = LocatorService.GetSyncLockPath(itemDirectory);
            if (FileProvider.Exists(syncLockFile)) {
                RestoreProject(itemDirectory);
            } else {
                RemovePartialSyncFile(itemDirectory);
                RemoveBackupFile(itemDirectory);
            }
        }
        /// <summary>
        /// Subclass hooks for the item's own format; the base class only handles paths, ordering
        /// and recovery.
        /// </summary>
        protected abstract T ExtractItemInfoFromItemFile(string itemPath);
        protected abstract T ExtractItemInfoFromItemInfoFile(string itemInfoFile);
        protected abstract ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile);
        /// <summary>
        /// Virtual so subclasses can wrap extraction; the base version just delegates.
        /// </summary>
        protected virtual T GetItemInfo(string itemPath) {
            T conformedItemInfo = ExtractItemInfoFromItemFile(itemPath);
            return conformedItemInfo;
        }

        protected virtual ProjectVersionInfo GetItemVersionInfo(string itemFile) {
            ProjectVersionInfo conformedProjectVersionInfo = ExtractItemVersionInfoFromItemFile(itemFile);
            return conformedProjectVersionInfo;
        }
        protected abstract T InsertItemInfoIntoItemFile(string itemFile, T itemInfo);
        protected abstract void InsertItemInfoIntoItemInfoFile(string itemInfoFile, T itemInfo);
        protected abstract ProjectVersionInfo UpgradeItem(string itemFile);

        /// <summary>
        /// Returns quietly when the directory is missing. Both searches include subdirectories, and
        /// each match is moved to the same path with its extension replaced by the matching
        /// FileExtensions value.
        /// </summary>
        private void ChangeExtensions(string itemsDirectory) {
            if (!DirectoryProvider.Exists(itemsDirectory)) {
                return;
            }
            string[] itemFilePaths = DirectoryProvider.GetFiles(itemsDirectory, "*.itim", true);
            foreach (string itemFilePath in itemFilePaths) {
                string newItemFilePath = itemFilePath.Replace(".itim", String.Format(".{0}", FileExtensions.Project));
                FileProvider.Move(itemFilePath, newItemFilePath);
            }
            string[] catalogFilePaths = DirectoryProvider.GetFiles(itemsDirectory, "*.itic", true);
            foreach (string catalogFilePath in catalogFilePaths) {
                string newCatalogFilePath = catalogFilePath.Replace(".itic", String.Format(".{0}", FileExtensions.Catalog));
                FileProvider.Move(catalogFilePath, newCatalogFilePath);
            }
        }

        /// <summary>
        /// Prefers the info file but falls back to the item file when the info file is missing,
        /// unreadable, has an empty Id or Name, or names something other than the item file.
        /// recreateInfoFile stops the last check from rebuilding a file that was just rebuilt.
        /// </summary>
        private T GetValidItemInfo(string itemDirectory, string itemPath) {
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, DirectoryProvider);
            T itemInfo = null;
            bool recreateInfoFile = false;
            bool extractionError = false;
            try {
                // Only a probe: the result is discarded and only whether it threw is kept.
                GetItemInfoFromItemInfoFile(itemDirectory);
            } catch (Exception) {
                extractionError = true;
            }
            // Rebuilding from the item file is mandatory here, so a null result means the item
            // cannot be used and throws.
            if (String.IsNullOrEmpty(itemInfoFile) || !FileProvider.Exists(itemInfoFile) || extractionError) {
                itemInfo = GetItemInfo(itemPath);
                if (itemInfo == null) {
                    throw new ProjectUnusableException("The item info could not be retrieved.");
                }
                CreateItemInfoFile(itemDirectory, itemInfo);
                recreateInfoFile = true;
            }
            if (itemInfo == null) {
                itemInfo = GetItemInfoFromItemInfoFile(itemDirectory);
                if (itemInfo.Id == Guid.Empty || String.IsNullOrEmpty(itemInfo.Name)) {
                    itemInfo = GetItemInfo(itemPath);
                    FileProvider.Delete(itemInfoFile);
                    CreateItemInfoFile(itemDirectory, itemInfo);
                    recreateInfoFile = true;
                }
            }
            string itemFileName = System.IO.Path.GetFileNameWithoutExtension(itemPath);
            // E.g. the item file is "Roads.ext" but the info file says "Streets": the info file is
            // rebuilt from the item file's own data, and VerifyItemSanity then compares names
            // again.
            if (itemFileName != itemInfo.Name && !recreateInfoFile) {
                itemInfo = GetItemInfo(itemPath);
                FileProvider.Delete(itemInfoFile);
                CreateItemInfoFile(itemDirectory, itemInfo);
            }
            return itemInfo;
        }

        /// <summary>
        /// For each loose item file, its info is read from the file itself. If a directory for that
        /// Id already exists, the file is set aside as "&lt;name&gt;.&lt;Ignore extension&gt;" in
        /// the items directory. Otherwise it is copied into a new item directory with a fresh info
        /// file. Originals are deleted only after the copy.
        /// </summary>
        private void MoveLooseProjectFiles(string itemsDirectory) {
            if (!DirectoryProvider.Exists(itemsDirectory)) {
                return;
            }
            string[] itemFilePaths = LocatorService.GetItemFilePaths(itemsDirectory, DirectoryProvider);
            foreach (string itemFilePath in itemFilePaths) {
                try {
                    T itemInfo = GetItemInfo(itemFilePath);
                    if (LocatorService.ItemDirectoryExists(itemsDirectory, itemInfo.Id, DirectoryProvider)) {
                        string itemFileName = System.IO.Path.GetFileNameWithoutExtension(itemFilePath);
                        if (String.IsNullOrEmpty(itemFileName)) {
                            // A file whose name is empty without its extension cannot be given an
                            // ignore name, so it is left in place.
                            continue;
                        }
                        string ignoreItemFilePath = String.Format("{0}.{1}", System.IO.Path.Combine(itemsDirectory, itemFileName),
                                                                             FileExtensions.Ignore);
                        FileProvider.Copy(itemFilePath, ignoreItemFilePath);
                        FileProvider.Delete(itemFilePath);
                    } else {
                        OrganizeNewItemDirectory(itemsDirectory, itemInfo.Id);
                        string newItemFile = LocatorService.GetItemPath(itemsDirectory, itemInfo);
                        FileProvider.Copy(itemFilePath, newItemFile);
                        FileProvider.Delete(itemFilePath);
                        string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
                        CreateItemInfoFile(itemDirectory, itemInfo);
                    }
                } catch (SqlCeSchemaUpdateException schemaException) {
                    // This project is not supported, it couldn't be upgraded.  Leave it in its containing folder.
                    ErrorLogger.Error(schemaException.Message, schemaException);
                }
            }
        }

        /// <summary>
        /// Clears a half-written sync file if one is found; an empty path means none was located.
        /// </summary>
        private void RemovePartialSyncFile(string projectDirectory) {
            string itemSyncFilePath = LocatorService.GetItemSyncFilePath(projectDirectory, DirectoryProvider);
            if (!String.IsNullOrEmpty(itemSyncFilePath) && FileProvider.Exists(itemSyncFilePath)) {
                FileProvider.Delete(itemSyncFilePath);
            }
        }

        private void RestoreProject(string projectDirectory) {
            // It's likely that we killed a sync in progress.  No need to worry about the partial.
            RemovePartialSyncFile(projectDirectory);
            // The prior to state was i) Project, ii) PreSyncBackup.  Between i and ii, we can
            // restore either to i or ii.  Since ii exists already, we'd like to restore to i.
            // We do that by copying backup over the project file.
            string itemBackupFile = LocatorService.GetItemBackupPath(projectDirectory, DirectoryProvider);
            // Resolved after the partial sync file is removed, by searching the directory, so it
            // finds the current item file.
            string itemFile = LocatorService.GetItemPath(projectDirectory, DirectoryProvider);
            if (!String.IsNullOrEmpty(itemBackupFile) && FileProvider.Exists(itemBackupFile)) {
                FileProvider.Copy(itemBackupFile, itemFile, true);
            } else {
                // We got a SyncLock but no PreSyncBackup.  This project can't be restored, so remove it.
                if (FileProvider.Exists(itemFile)) {
                    FileProvider.Delete(itemFile);
                }
            }
            // Removing the lock and then the backup means a later VerifySyncLock takes the
            // clean-up branch instead of restoring again.
            string syncLockFile = LocatorService.GetSyncLockPath(projectDirectory);
            if (!String.IsNullOrEmpty(syncLockFile) && FileProvider.Exists(syncLockFile)) {
                FileProvider.Delete(syncLockFile);
            }
            RemoveBackupFile(projectDirectory);
        }

        /// <summary>
        /// Same probe pattern as GetValidItemInfo: if the version file is missing or unreadable, it
        /// is rebuilt from the item file under the given name.
        /// </summary>
        private void VerifyItemVersionFile(string itemDirectory, string itemPath, string itemName) {
            string itemVersionInfoFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);
            bool extractionError = false;
            try {
                GetItemVersionInfoFromItemVersionInfoFile(itemDirectory);
            } catch (Exception) {
                extractionError = true;
            }
            if (String.IsNullOrEmpty(itemVersionInfoFile) || !FileProvider.Exists(itemVersionInfoFile) || extractionError) {
                ProjectVersionInfo itemVersionInfo = GetItemVersionInfo(itemPath);
                CreateItemVersionInfoFile(itemDirectory, itemName, itemVersionInfo);
            }
        }

        /// <summary>
        /// Four outcomes of taking the open lock: a reclaimed lock is closed and kept, an abandoned
        /// or failed lock throws with the holder's user, and a lock newly created here is deleted.
        /// With no lock file and no flag set, nothing happens.
        /// </summary>
        private void VerifyOpenLock(string itemDirectory) {
            string openLockPath = LocatorService.GetOpenLockPath(itemDirectory);
            LockResult openLockResult = LockFile.GetLock(openLockPath, FileProvider);
            if (openLockResult.Reclaimed) {
                // Immediately close it up so that we can modify the directory.
                openLockResult.LockFile.Close();
            } else if (openLockResult.Abandoned) {
                // Abandoned is set so callers can tell a stale lock from one currently held.
                throw new ItemLockedException(openLockResult.User) { Abandoned = true };
            } else if (openLockResult.Failed) {
                throw new ItemLockedException(openLockResult.User);
            } else if (openLockResult.LockFile != null) {
                // This item apparently wasn't locked; but close/delete the OpenLock that was created in GetLock.
                openLockResult.LockFile.Delete();
            }
        }
    }
}
