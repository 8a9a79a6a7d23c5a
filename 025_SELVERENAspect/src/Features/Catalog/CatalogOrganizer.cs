/*
 * Reads and writes catalog metadata for the generic synchable-item organizer, using either the SQL
 * CE catalog file or its XML info file. Each override that touches the catalog file opens a
 * SqlCeCatalog, does its work and disposes it before returning. Reading info from a catalog file
 * below schema 1.3 first upgrades that file in place, with a backup and a sync lock around the
 * upgrade. Info files are sanitized on disk before they are deserialized.
 */
using System;
using System.IO;
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogOrganizer : SynchableItemOrganizer<CatalogInfo>
    {
        private readonly XmlSerializer<CatalogInfo> _catalogInfoSerializer = new XmlSerializer<CatalogInfo>();

        public CatalogOrganizer(IFile fileProvider, IDirectory directoryProvider) 
            : base(fileProvider, directoryProvider)
        {
        }

        /// <summary>
        /// The method returns null when an upgrade is needed and fails, because info is assigned
        /// only on success. For example, a file reporting version 1.2 sets sync, skips the first
        /// read and gets its info after Update, while a 1.3 file is read directly.
        /// </summary>
        protected override CatalogInfo ExtractItemInfoFromItemFile(string itemPath)
        {
            var sync = false;
            CatalogInfo info = null;
            var minimumCatalogVersion = new SchemaVersion(1, 3);  // 1.3 was the first release of .Catalog files

            // The open lock lives in the item's own directory. Whatever LockFile the result
            // carries is passed to the catalog, and for an abandoned or failed lock that is none.
            var lockFile = LockFile.GetLock(Path.Combine(Path.GetDirectoryName(itemPath), LockFile.OPEN), FileProvider);
            using (var catalog = new SqlCeCatalog(itemPath, lockFile.LockFile))
            {
                catalog.Open();
                // This if block is a "fix" for 1.3.0 Catalog files where
                // the LastEditDateTime was not getting updated when 
                // changes were made to the Catalog.
                if (catalog.GetProjectVersionInfo().ProjectVersion < minimumCatalogVersion)
                {
                    sync = true;
                }
                else
                {
                    info = catalog.Storage.GetCatalogInfo();
                }
            }

            if (sync)
            {
                var parent = Path.GetDirectoryName(itemPath);
                var name = Path.GetFileNameWithoutExtension(itemPath);

                try
                {
                    // The backup and sync lock are created before the upgrade and removed only
                    // after it succeeds. On an exception they are left in place and
                    // VerifyItemSanity is called on the directory.
                    CreateBackup(parent, name);
                    CreateSyncLockFile(parent);

                    // The first connection has already been disposed, so the file is reopened for
                    // the update, this time with no lock file.
                    using (var catalog = new SqlCeCatalog(itemPath, null))
                    {
                        catalog.Open();
                        catalog.Update();
                        info = catalog.Storage.GetCatalogInfo();
                    }

                    RemoveBackupFile(parent);
                    RemoveSyncLockFile(parent);
                }
                catch (Exception ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    VerifyItemSanity(parent);
                }
            }
            return info;
        }

        protected override CatalogInfo ExtractItemInfoFromItemInfoFile(string itemInfoFile)
        {
            // Sanitize may first rewrite the file so its root namespace matches the XmlRoot that
            // CatalogInfo declares.
            CatalogInfo.Sanitize(itemInfoFile);
            return _catalogInfoSerializer.Deserialize(itemInfoFile);
        }

        protected override ProjectVersionInfo ExtractItemVersionInfoFromItemFile(string itemFile)
        {
            using (var catalog = new SqlCeCatalog(itemFile))
            {
                catalog.Open();
                return catalog.GetProjectVersionInfo();
            }
        }

        protected override CatalogInfo InsertItemInfoIntoItemFile(string itemFile, CatalogInfo itemInfo)
        {
            using (var catalog = new SqlCeCatalog(itemFile))
            {
                catalog.Open();
                // It returns the info read back after the update rather than the argument, so the
                // caller gets what the storage holds.
                catalog.Storage.Update(itemInfo);
                var info = catalog.Storage.GetCatalogInfo();
                return info;
            }
        }

        protected override void InsertItemInfoIntoItemInfoFile(string itemInfoFile, CatalogInfo itemInfo)
        {
            itemInfo.Serialize(_catalogInfoSerializer, itemInfoFile);
        }

        protected override ProjectVersionInfo UpgradeItem(string itemFile)
        {
            using (var catalog = new SqlCeCatalog(itemFile))
            {
                catalog.Open();
                catalog.Update();
                return catalog.GetProjectVersionInfo();
            }
        }
    }
}
