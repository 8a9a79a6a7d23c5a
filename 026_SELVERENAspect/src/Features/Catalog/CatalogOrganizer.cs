/*
 * Reads and writes catalog info for catalog database files and their XML info files, and upgrades
 * catalog databases. Reading info from a database first takes an open lock. It then either reads
 * the info directly or, for schema versions below 1.3, runs an upgrade guarded by a backup and a
 * sync lock file. The other overrides each open the database without a lock file for a single
 * read, write or update.
 */
namespace SELVEREN.Aspect.Features.Catalog {
    using System;
    using System.IO;
    using DataStorage.SqlCe.Catalog;
    using Projects;
    using SELVEREN.Common.Data.Schema;
    using SELVEREN.Common.Data.SqlCe;
    using SELVEREN.Common.Logging;
    using SELVEREN.Common.Serialization;
    using SELVEREN.Common.Storage;


    public class CatalogOrganizer : SynchableItemOrganizer<CatalogInfo> {
        private readonly XmlSerializer<CatalogInfo> _catalogInfoSerializer = new XmlSerializer<CatalogInfo>();

        public CatalogOrganizer(IFile fileProvider, IDirectory directoryProvider)
            : base(fileProvider, directoryProvider) {}

        protected override CatalogInfo ExtractItemInfoFromItemFile(string itemPath) {
            bool upgrade = false;
            CatalogInfo catalogInfo = null;
            SchemaVersion upgradeVersion = new SchemaVersion(1, 3);

            LockResult lockResult = LockFile.GetLock(Path.Combine(Path.GetDirectoryName(itemPath), LockFile.OPEN), FileProvider);
            // The version check runs in its own using block, so the database is closed before the
            // upgrade reopens it.
            using(SqlCeCatalog catalog = new SqlCeCatalog(itemPath, lockResult.LockFile)) {
                catalog.Open();
                if(catalog.GetProjectVersionInfo().ProjectVersion < upgradeVersion) {
                    upgrade = true;
                } else {
                    catalogInfo = catalog.Storage.GetCatalogInfo();
                }
            }

            if(upgrade) {
                string directory = Path.GetDirectoryName(itemPath);
                string name = Path.GetFileNameWithoutExtension(itemPath);

                try {
                    CreateBackup(directory, name);
                    // The backup and sync lock are created before the update and removed only
                    // after it succeeds. On an exception both are left in place, and
                    // VerifyItemSanity is run on the directory.
                    CreateSyncLockFile(directory);
                    using(SqlCeCatalog catalog = new SqlCeCatalog(itemPath, null)) {
                        catalog.Open();
                        catalog.Update();
                        catalogInfo = catalog.Storage.GetCatalogInfo();
                    }
                    RemoveBackupFile(directory);
                    RemoveSyncLockFile(directory);
                } catch(Exception exception) {
                    ErrorLogger.Error(exception.Message, exception);
                    VerifyItemSanity(directory);
                }
            }

            // Null when an upgrade failed, because catalogInfo is only set after a successful
            // update.
            return catalogInfo;
        }

        protected override CatalogInfo ExtractItemInfoFromItemInfoFile(string itemInfoFile) {
            CatalogInfo.Sanitize(itemInfoFile);
            return _catalogInfoSerializer.Deserialize(itemInfoFile);
        }

        protected override ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile) {
            using(SqlCeCatalog catalog = new SqlCeCatalog(itemFile, null)) {
                catalog.Open();
                return catalog.GetProjectVersionInfo();
            }
        }

        protected override CatalogInfo InsertItemInfoIntoItemFile(string itemFile, CatalogInfo itemInfo) {
            using(SqlCeCatalog catalog = new SqlCeCatalog(itemFile, null)) {
                catalog.Open();
                catalog.Storage.Update(itemInfo);
                // Returns the info read back from storage after the update, not the object passed
                // in.
                CatalogInfo catalogInfo = catalog.Storage.GetCatalogInfo();
                return catalogInfo;
            }
        }

        protected override void InsertItemInfoIntoItemInfoFile(string itemInfoFile, CatalogInfo itemInfo) {
            itemInfo.Serialize(_catalogInfoSerializer, itemInfoFile);
        }

        protected override ProjectVersionInfo UpgradeItem(string itemFile) {
            using(SqlCeCatalog catalog = new SqlCeCatalog(itemFile, null)) {
                catalog.Open();
                catalog.Update();
                return catalog.GetProjectVersionInfo();
            }
        }
    }
}
