using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;
using System;
using System.IO;

namespace SELVEREN.Aspect
{
    /// <summary>
    /// Manages an item's directory on disk: the item file, its info and version sidecar files,
    /// backups, and the open and sync lock files.
    /// </summary>
    public abstract class SynchableItemOrganizer<T> where T : SynchableItemInfo
    {
        #region Fields

        protected readonly IDirectory DirectoryProvider;
        protected readonly IFile FileProvider;
        protected readonly SynchableItemLocatorService<T> LocatorService;
        private readonly IXmlSerializer<ProjectVersionInfo> _versionInfoSerializer = new XmlSerializer<ProjectVersionInfo>();

        #endregion

        #region Constructors

        protected SynchableItemOrganizer(IFile fileProvider, IDirectory directoryProvider)
        {
            if (fileProvider == null)
            {
                throw new ArgumentNullException("fileProvider");
            }

            if (directoryProvider == null)
            {
                throw new ArgumentNullException("directoryProvider");
            }

            FileProvider = fileProvider;
            DirectoryProvider = directoryProvider;
            LocatorService = new SynchableItemLocatorService<T>();
        }

        #endregion

        #region Abstract Methods

        protected abstract T ExtractItemInfoFromItemFile(string itemPath);
        protected abstract T ExtractItemInfoFromItemInfoFile(string itemInfoFile);
        protected abstract ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile);
        protected abstract T InsertItemInfoIntoItemFile(string itemFile, T itemInfo);
        protected abstract void InsertItemInfoIntoItemInfoFile(string itemInfoFile, T itemInfo);
        protected abstract ProjectVersionInfo UpgradeItem(string itemFile);

        #endregion

        #region Public Methods

        public virtual void CreateItemInfoFile(string itemDirectory, T itemInfo)
        {
            // get the info file path
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, itemInfo.Name);

            // insert the item info back into the item info file
            InsertItemInfoIntoItemInfoFile(itemInfoFile, itemInfo);
        }

        public virtual void CreateItemVersionInfoFile(string itemDirectory, string itemName, ProjectVersionInfo itemVersion)
        {
            // get the item version path
            string itemVersionPath = LocatorService.GetItemVersionInfoPath(itemDirectory, itemName);

            // insert the version into the version info file
            InsertItemVersionIntoItemVersionInfoFile(itemVersionPath, itemVersion);
        }

        public virtual T GetItemInfoFromItemInfoFile(string itemDirectory)
        {
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, DirectoryProvider);
            return ExtractItemInfoFromItemInfoFile(itemInfoFile);
        }

        public virtual ProjectVersionInfo GetItemVersionInfoFromItemVersionInfoFile(string itemDirectory)
        {
            string itemVersionFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);
            return ExtractItemVersionInfoFromItemVersionInfoFile(itemVersionFile);
        }

        /// <summary>
        /// Creates the directory only when it is missing, so calling this more than once is
        /// harmless.
        /// </summary>
        public virtual string OrganizeNewItemDirectory(string itemsDirectory, Guid itemId)
        {
            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemId);
            if (!DirectoryProvider.Exists(itemDirectory))
            {
                DirectoryProvider.CreateDirectory(itemDirectory, true);
            }
            return itemDirectory;
        }

        /// <summary>
        /// The item is rebuilt from a backup copy under a sync lock; if the process stops midway,
        /// VerifySyncLock restores from that backup.
        /// </summary>
        public virtual void RenameItemFile(string itemDirectory, T itemInfo)
        {
            // get the old item file path
            string oldItemPath = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);

            // get the new item file path
            string newItemPath = LocatorService.GetItemPath(itemDirectory, itemInfo.Name);

            // An empty string comes back when there is no item file, and the copy below would then
            // fail.
            string backupPath = CreateBackup(itemDirectory, itemInfo.Name);

            // create the sync lock file
            CreateSyncLockFile(itemDirectory);

            // delete the old item file
            FileProvider.Delete(oldItemPath);

            // copy the temp back up file onto new item path
            FileProvider.Copy(backupPath, newItemPath, true);

            // remove the sync lock
            RemoveSyncLockFile(itemDirectory);

            // remove the back up
            RemoveBackupFile(itemDirectory);
        }

        /// <summary>
        /// The sidecar files are deleted first so stale info or version data cannot outlive a
        /// failed insert.
        /// </summary>
        public virtual void UpdateItemInfo(string itemsDirectory, T itemInfo)
        {
            // get item directory path
            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);

            // get the item path
            string itemPath = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);

            // delete the existing info file
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, DirectoryProvider);
            if (FileProvider.Exists(itemInfoFile))
            {
                FileProvider.Delete(itemInfoFile);
            }

            // delete the existing version file
            string itemVersionFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);
            if (FileProvider.Exists(itemVersionFile))
            {
                FileProvider.Delete(itemVersionFile);
            }

            // determine if the name changed
            // get the name of the file
            string oldName = Path.GetFileNameWithoutExtension(itemPath);
            bool nameChanged = (oldName != itemInfo.Name);

            // insert back into item file
            var returnedItemInfo = InsertItemInfoIntoItemFile(itemPath, itemInfo);

            // insert item info into the info file
            CreateItemInfoFile(itemDirectory, returnedItemInfo);

            // extract the version
            var itemVersion = ExtractItemVersionInfoFromItemFile(itemPath);

            // insert the version into the version info file
            CreateItemVersionInfoFile(itemDirectory, returnedItemInfo.Name, itemVersion);

            // only if able to insert the info back into the item, is it safe to rename the item file with the new name
            if (nameChanged)
            {
                // The rename uses the passed item info, not the info returned by the insert.
                RenameItemFile(itemDirectory, itemInfo);
            }
        }

        /// <summary>
        /// The old version file is removed before the upgrade, so a failed upgrade leaves no stale
        /// version behind.
        /// </summary>
        public virtual void UpgradeItem(string itemsDirectory, T itemInfo)
        {
            // get the item directory path
            string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);

            // get the item path
            string itemFile = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);

            // get the item's version file path
            string itemVersionFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);

            // delete any existing version file
            if (FileProvider.Exists(itemVersionFile))
            {
                FileProvider.Delete(itemVersionFile);
            }

            // get the upgraded version
            ProjectVersionInfo version = UpgradeItem(itemFile);

            // create the item version file
            CreateItemVersionInfoFile(itemDirectory, itemInfo.Name, version);
        }

        public string CreateBackup(string itemDirectory, string itemName)
        {
            string itemPath = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);
            if (string.IsNullOrEmpty(itemPath))
            {
                return string.Empty; // there is no file for this item yet so it doesn't have a back up
            }

            string backupPath = LocatorService.GetItemBackupPath(itemDirectory, itemName);
            FileProvider.Copy(itemPath, backupPath, true);

            return backupPath;
        }

        public void CreateSyncLockFile(string itemDirectory)
        {
            string syncLockPath = LocatorService.GetSyncLockPath(itemDirectory);
            FileProvider.Touch(syncLockPath);
        }

        public ProjectVersionInfo ExtractItemVersionInfoFromItemVersionInfoFile(string itemVersionFile)
        {
            // The file is sanitized in place before it is deserialized.
            ProjectVersionInfo.Sanitize(itemVersionFile);
            return _versionInfoSerializer.Deserialize(itemVersionFile);
        }

        public void InsertItemVersionIntoItemVersionInfoFile(string itemVersionInfoFile, ProjectVersionInfo itemVersion)
        {
            itemVersion.Serialize(_versionInfoSerializer, itemVersionInfoFile);
        }

        /// <summary>
        /// Loose files are moved into item directories first, and only then are the old extensions
        /// renamed.
        /// </summary>
        public void OrganizeItems(string itemsDirectory)
        {
            // move any project, synchronizable, or stray files
            MoveLooseProjectFiles(itemsDirectory);

            ChangeExtensions(itemsDirectory);
        }

        public void RemoveBackupFile(string projectDirectory)
        {
            string backupPath = LocatorService.GetItemBackupPath(projectDirectory, DirectoryProvider);
            if (!string.IsNullOrEmpty(backupPath) && FileProvider.Exists(backupPath))
            {
                FileProvider.Delete(backupPath);
            }
        }

        public void RemoveSyncLockFile(string projectDirectory)
        {
            string syncLockPath = LocatorService.GetSyncLockPath(projectDirectory);
            if (FileProvider.Exists(syncLockPath))
            {
                FileProvider.Delete(syncLockPath);
            }
        }

        /// <summary>
        /// Lock checks come first, so a project left by an interrupted sync is restored before its
        /// file and info are inspected.
        /// </summary>
        public void VerifyItemSanity(string itemDirectory)
        {
            VerifyOpenLock(itemDirectory);
            VerifySyncLock(itemDirectory);
            string itemPath = LocatorService.GetItemPath(itemDirectory, DirectoryProvider);

            if (string.IsNullOrEmpty(itemPath) || !FileProvider.Exists(itemPath))
            {
                throw new Projects.ProjectMissingException("The item is missing.");
            }

            // make sure the item info exist (and is up to date)
            T itemInfo = GetValidItemInfo(itemDirectory, itemPath);
            if (itemInfo == null)
            {
                throw new Projects.ProjectUnusableException("The item info was not valid.");
            }

            // make sure the name of the file matches the name of the item
            string itemFileName = Path.GetFileNameWithoutExtension(itemPath);
            // The info file is taken as authoritative for the name, so the file is renamed to
            // match it.
            if (itemFileName != itemInfo.Name)
            {
                RenameItemFile(itemDirectory, itemInfo);
            }

            VerifyItemVersionFile(itemDirectory, itemPath, itemInfo.Name);
        }

        /// <summary>
        /// A leftover sync lock means a sync was interrupted, so the project is rolled back instead
        /// of cleaned up.
        /// </summary>
        public void VerifySyncLock(string itemDirectory)
        {
            string syncLockPath = LocatorService.GetSyncLockPath(itemDirectory);
            if (FileProvider.Exists(syncLockPath))
            {
                RestoreProject(itemDirectory);
                return;
            }

            // remove any partial sync file
            RemovePartialSyncFile(itemDirectory);

            // remove project back up if present since a sync did not happen.
            RemoveBackupFile(itemDirectory);
        }

        #endregion

        #region Methods

        protected virtual T GetItemInfo(string itemPath)
        {
            return ExtractItemInfoFromItemFile(itemPath);
        }

        protected virtual ProjectVersionInfo GetItemVersionInfo(string itemFile)
        {
            return ExtractItemVersionInfoFromItemFile(itemFile);
        }

        /// <summary>
        /// Renames files with the old .itim and .itic extensions to the current project and catalog
        /// extensions, searching subdirectories too.
        /// </summary>
        private void ChangeExtensions(string itemsDirectory)
        {
            if (!DirectoryProvider.Exists(itemsDirectory))
            {
                return;
            }

            string[] projectVersionFilePaths = DirectoryProvider.GetFiles(itemsDirectory, "*.itim", true);
            for (int i = 0; i < projectVersionFilePaths.Length; i++)
            {
                string projectVersionFilePath = projectVersionFilePaths[i];
                // Replace swaps every ".itim" in the path, including any inside directory names.
                var projectPath = projectVersionFilePath.Replace(".itim", string.Format(".{0}", FileExtensions.Project));
                FileProvider.Move(projectVersionFilePath, projectPath);
            }

            string[] catalogVersionFilePaths = DirectoryProvider.GetFiles(itemsDirectory, "*.itic", true);
            for (int i = 0; i < catalogVersionFilePaths.Length; i++)
            {
                string catalogVersionFilePath = catalogVersionFilePaths[i];
                var catalogPath = catalogVersionFilePath.Replace(".itic", string.Format(".{0}", FileExtensions.Catalog));
                FileProvider.Move(catalogVersionFilePath, catalogPath);
            }
        }

        /// <summary>
        /// Returns info that matches the item file, rebuilding the info file when it is missing,
        /// unreadable, or has an empty id or name.
        /// </summary>
        private T GetValidItemInfo(string itemDirectory, string itemPath)
        {
            string itemInfoFile = LocatorService.GetItemInfoPath(itemDirectory, DirectoryProvider);
            T info = default(T);

            bool dirty = false;
            bool unreadable = false;

            try
            {
                // This read only tests whether the file parses; the result is not kept.
                GetItemInfoFromItemInfoFile(itemDirectory);
            }
            catch (Exception)
            {
                unreadable = true;
            }

            if (string.IsNullOrEmpty(itemInfoFile) || !FileProvider.Exists(itemInfoFile) || unreadable)
            {
                info = GetItemInfo(itemPath);

                if (info == null)
                {
                    throw new Projects.ProjectUnusableException("The item info could not be retrieved.");
                }

                // insert item info into the info file
                CreateItemInfoFile(itemDirectory, info);

                // Marks that the info was just taken from the item file itself, so the name check
                // below is skipped.
                dirty = true;
            }

            // read in the item info from the file
            if (info == null)
            {
                info = GetItemInfoFromItemInfoFile(itemDirectory);

                // if guid is empty or name it blank
                if (info.Id == Guid.Empty || string.IsNullOrEmpty(info.Name))
                {
                    info = GetItemInfo(itemPath);

                    FileProvider.Delete(itemInfoFile);

                    // insert item info into the info file
                    CreateItemInfoFile(itemDirectory, info);

                    dirty = true;
                }
            }

            string fileName = Path.GetFileNameWithoutExtension(itemPath);
            // Info read from a readable sidecar whose name differs from the file name is replaced
            // with info from the item file.
            if ((fileName != info.Name) && !dirty)
            {
                // item info from the file is most likely corrupt -- file name is more reliable
                // re-retrieve info from item file
                info = GetItemInfo(itemPath);

                // delete the back-up / old item info
                FileProvider.Delete(itemInfoFile);

                // insert item info into the info file
                CreateItemInfoFile(itemDirectory, info);
            }

            return info;
        }

        /// <summary>
        /// Moves each item file found directly in the items folder into its own id-named directory;
        /// files whose id already has a directory are renamed to the ignore extension.
        /// </summary>
        private void MoveLooseProjectFiles(string itemsDirectory)
        {
            if (!DirectoryProvider.Exists(itemsDirectory))
            {
                return;
            }

            string[] itemPaths = LocatorService.GetItemFilePaths(itemsDirectory, DirectoryProvider);

            for (int i = 0; i < itemPaths.Length; i++)
            {
                string itemPath = itemPaths[i];
                try
                {
                    // retrieve the info to see if an item directory already exists
                    T itemInfo = GetItemInfo(itemPath);

                    // An existing directory for this id means this file is a duplicate of an item
                    // already organized.
                    if (LocatorService.ItemDirectoryExists(itemsDirectory, itemInfo.Id, DirectoryProvider))
                    {
                        // if an item directory exist move the item into the .ignore extension
                        // get the item name
                        string itemName = Path.GetFileNameWithoutExtension(itemPath);
                        if (string.IsNullOrEmpty(itemName))
                        {
                            continue;
                        }

                        // this is a duplicate item (i.e same id) so change the extension to .ignore
                        string newItemPath = string.Format("{0}.{1}", Path.Combine(itemsDirectory, itemName), FileExtensions.Ignore);

                        // move the file to the new path
                        FileProvider.Copy(itemPath, newItemPath);
                        FileProvider.Delete(itemPath);
                    }
                    else
                    {
                        // otherwise create an item directory
                        OrganizeNewItemDirectory(itemsDirectory, itemInfo.Id);

                        // move file into item directory, remove its extension
                        string itemKeepPath = LocatorService.GetItemPath(itemsDirectory, itemInfo);
                        FileProvider.Copy(itemPath, itemKeepPath);
                        FileProvider.Delete(itemPath);

                        string itemDirectory = LocatorService.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);

                        CreateItemInfoFile(itemDirectory, itemInfo);
                    }
                }
                catch (SqlCeSchemaUpdateException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
            }
        }

        private void RemovePartialSyncFile(string projectDirectory)
        {
            string syncPath = LocatorService.GetItemSyncFilePath(projectDirectory, DirectoryProvider);
            if (!string.IsNullOrEmpty(syncPath) && FileProvider.Exists(syncPath))
            {
                FileProvider.Delete(syncPath);
            }
        }

        /// <summary>
        /// Rolls back an interrupted sync: with a backup the project file is restored from it, and
        /// without one the project file is deleted.
        /// </summary>
        private void RestoreProject(string projectDirectory)
        {
            // if there is a sync file, then it was a failed sync
            // so remove the partial sync file if it exists
            RemovePartialSyncFile(projectDirectory);

            // get back up file path if it exists
            string backupPath = LocatorService.GetItemBackupPath(projectDirectory, DirectoryProvider);

            // get project path
            string projectPath = LocatorService.GetItemPath(projectDirectory, DirectoryProvider);

            // if there is a back up move it over the project file
            // otherwise remove the project file
            if (!string.IsNullOrEmpty(backupPath) && FileProvider.Exists(backupPath))
            {
                FileProvider.Copy(backupPath, projectPath, true);
            }
            else if (FileProvider.Exists(projectPath))
            {
                FileProvider.Delete(projectPath);
            }

            // remove the sync lock file
            string syncLockPath = LocatorService.GetSyncLockPath(projectDirectory);
            if (!string.IsNullOrEmpty(syncLockPath) && FileProvider.Exists(syncLockPath))
            {
                FileProvider.Delete(syncLockPath);
            }

            RemoveBackupFile(projectDirectory);
        }

        private void VerifyItemVersionFile(string itemDirectory, string itemPath, string itemName)
        {
            string itemVersionFile = LocatorService.GetItemVersionInfoPath(itemDirectory, DirectoryProvider);

            // A version file that fails to parse is treated the same as a missing one and is
            // rebuilt from the item file.
            bool unreadable = false;
            try
            {
                GetItemVersionInfoFromItemVersionInfoFile(itemDirectory);
            }
            catch (Exception)
            {
                unreadable = true;
            }

            if (string.IsNullOrEmpty(itemVersionFile) || !FileProvider.Exists(itemVersionFile) || unreadable)
            {
                ProjectVersionInfo version = GetItemVersionInfo(itemPath); // read the version from item file
                CreateItemVersionInfoFile(itemDirectory, itemName, version); // create the version file
            }
        }

        /// <summary>
        /// Takes the open lock to check that no one else holds the item; the lock file is then
        /// released.
        /// </summary>
        private void VerifyOpenLock(string itemDirectory)
        {
            string lockPath = LocatorService.GetOpenLockPath(itemDirectory);
            var result = Projects.LockFile.GetLock(lockPath, FileProvider);
            // A reclaimed lock is closed and kept on disk, while a newly taken lock is deleted at
            // the end.
            if (result.Reclaimed)
            {
                result.LockFile.Close();
                return;
            }
            else if (result.Abandoned)
            {
                // An abandoned lock still blocks access, but the exception is flagged so callers
                // can tell it apart from an active one.
                throw new Projects.ItemLockedException(result.User) { Abandoned = true };
            }
            else if (result.Failed)
            {
                throw new Projects.ItemLockedException(result.User);
            }
            else if (result.LockFile != null)
            {
                result.LockFile.Delete();
            }
        }

        #endregion
    }
}
