using System.IO;
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Serialization;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.Aspect.Synchronization {
    /// <summary>Wrapper around the file system for catalogs stored over the remote file system abstraction</summary>
    /// <seealso cref="SELVEREN.Aspect.Projects.ProjectFileSystemOrganizer">ProjectFileSystemOrganizer</seealso>
    public class RemoteCatalogOrganizer : RemoteSynchableItemOrganizer<CatalogInfo> {
        /// <summary>The catalog info serializer</summary>
        private readonly XmlSerializer<CatalogInfo> _catalogInfoSerializer = new XmlSerializer<CatalogInfo>();

        /// <summary>Initializes a new instance of the <see cref="RemoteCatalogOrganizer">RemoteCatalogOrganizer</see> class.</summary>
        /// <param name="mobileDevice">The mobile device.</param>
        public RemoteCatalogOrganizer(IMobileDevice mobileDevice) : base(mobileDevice.Transport, mobileDevice.FileSystem.File, mobileDevice.FileSystem.Directory) {
        }

        /// <summary>Extracts the project info from the project file</summary>
        /// <param name="itemFile">The project file to extract the project info from. It is a local file, which means the file system operations can be used on that file</param>
        /// <returns>The extracted project info</returns>
        protected override CatalogInfo ExtractItemInfoFromItemFile(string itemFile)
        {
            // The catalog is opened twice: once to read the version, then again after a backup and
            // lock file exist, so the upgrade never runs without a backup.
            bool itemNeedsToBeUpgraded = false;
            CatalogInfo catalogInfo = null;
            // Catalogs older than schema 1.3 must be upgraded before their info can be read.
            var oldestUsableVersion = new SchemaVersion(1, 3);
            using (var catalog = new SqlCeCatalog(itemFile, null))
            {
                catalog.Open();
                if (catalog.GetProjectVersionInfo().ProjectVersion < oldestUsableVersion)
                {
                    itemNeedsToBeUpgraded = true;
                }
                else
                {
                    // Info is read only from catalogs that need no upgrade. The upgrade path reads
                    // it after Update.
                    catalogInfo = catalog.Storage.GetCatalogInfo();
                }
            }
            if (itemNeedsToBeUpgraded)
            {
                string itemDir = Path.GetDirectoryName(itemFile);
                string itemName = Path.GetFileNameWithoutExtension(itemFile);
                try
                {
                    // The backup and sync lock are created before the file is opened for Update,
                    // so a failed upgrade can be restored by VerifyItemSanity.
                    CreateBackup(itemDir, itemName);
                    CreateSyncLockFile(itemDir);
                    using (var catalog = new SqlCeCatalog(itemFile, null))
                    {
                        catalog.Open();
                        catalog.Update();
                        catalogInfo = catalog.Storage.GetCatalogInfo();
                        // Flags this info so callers can tell the catalog changed during
                        // extraction.
                        catalogInfo.JustUpgraded = true;
                    }
                    // The backup and lock are removed only after a successful upgrade; on failure
                    // they stay for VerifyItemSanity to use.
                    RemoveBackupFile(itemDir);
                    RemoveSyncLockFile(itemDir);
                }
                catch (System.Exception ex)
                {
                    // The exception is logged and swallowed, so the method returns null for a
                    // catalog whose upgrade failed.
                    SELVEREN.Common.Logging.ErrorLogger.Error(ex.Message, ex);
                    VerifyItemSanity(itemDir);
                }
            }
            return catalogInfo;
        }

        /// <summary>Extracts the project info from the project info file<br/>.Used for projects on remote location, because they dont have a file to extract the info from.</summary>
        /// <param name="itemInfoFile">The project info file to extract the info from</param>
        /// <returns>The extracted project info</returns>
        protected override CatalogInfo ExtractItemInfoFromItemInfoFile(string itemInfoFile) {
            // The info file is sanitized on disk before deserializing, so it is rewritten in
            // place.
            CatalogInfo.Sanitize(itemInfoFile);
            return _catalogInfoSerializer.Deserialize(itemInfoFile);
        }

        /// <summary>Extracts the project version info from the project file</summary>
        /// <param name="itemFile">The project file to extract the project version info from. It is a local file, which means the file system operations can be used on that file</param>
        /// <returns>The extracted project version info</returns>
        protected override ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile) {
            using (var storage = new SqlCeCatalog(itemFile, null)) {
                storage.Open();
                return storage.GetProjectVersionInfo();
            }
        }

        /// <summary>Inserts the project info into the project file</summary>
        /// <param name="itemFile">The project file to insert the project info into</param>
        /// <param name="itemInfo">The project info to insert</param>
        /// <returns>The project info that was inserted</returns>
        protected override CatalogInfo InsertItemInfoIntoItemFile(string itemFile, CatalogInfo itemInfo)
        {
            using (var catalog = new SqlCeCatalog(itemFile, null))
            {
                catalog.Open();
                // The info is read back after Update so the caller gets what the file actually
                // holds.
                catalog.Storage.Update(itemInfo);
                CatalogInfo info = catalog.Storage.GetCatalogInfo();
                return info;
            }
        }

        /// <summary>Inserts the project info into the project info file</summary>
        /// <param name="itemInfoFile">The project info file to insert the project info into</param>
        /// <param name="projectInfo">The project info to insert</param>
        protected override void InsertItemInfoIntoItemInfoFile(string itemInfoFile, CatalogInfo projectInfo) {
            projectInfo.Serialize(_catalogInfoSerializer, itemInfoFile);
        }

        /// <summary>Upgrades the specified item. Will do nothing if the item is up to date</summary>
        /// <param name="itemFile">The item file</param>
        /// <returns>The new version info for the item</returns>
        protected override ProjectVersionInfo UpgradeItem(string itemFile)
        {
            using (var storage = new SqlCeCatalogStorage(itemFile)) {
                storage.OpenConnectionPool();
                var provisioner = new SqlCePartCatalogFullSyncProvisioner();
                // Sync provisioning is removed before the schema Update, and the version is read
                // after Update, so the new version is reported.
                provisioner.Deprovision(storage);
                storage.Update();
                return storage.GetProjectVersionInfo();
            }
        }
    }
}
