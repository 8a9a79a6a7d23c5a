/*
 * Creates and opens part catalogs for a storage engine; only SqlCe is handled, and any other
 * engine throws InvalidOperationException. CreateCatalog trims the name, makes sure the active
 * project directory exists, creates the catalog under the active catalogs directory and disposes
 * it at once. GetCatalog builds the path "<catalogs directory>/<catalog id>/<name>.<catalog
 * extension>" and takes an "open.lock" file in that folder. It then hands the lock to the
 * SqlCeCatalog it returns.
 */
using System;
using System.IO;
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Features.Catalog
{
    public static class CatalogFactory
    {
        public static void CreateCatalog(CatalogInfo catalogInfo, StorageEngine storageEngine)
        {
            //Trim any extra spaces.
            catalogInfo.Name = catalogInfo.Name.Trim();

            switch (storageEngine)
            {
                case StorageEngine.SqlCe:
                    SqlCePartCatalogCreator catalogCreator = new SqlCePartCatalogCreator();

                    //Create the directory if it does not exist.
                    if (!Directory.Exists(Locations.ActiveProjectDirectory))
                    {
                        Directory.CreateDirectory(Locations.ActiveProjectDirectory);
                    }

                    var catalog = catalogCreator.CreatePartCatalog(Locations.ActiveCatalogsDirectory, catalogInfo);
                    // The new catalog is only created here and not kept open; callers open it
                    // through GetCatalog.
                    catalog.Dispose();
                    break;
                default:
                    throw new InvalidOperationException("The specified storage engine not supported.");
            }
        }

        public static IDataContainer<CatalogStorage> GetCatalog(CatalogInfo catalogInfo, StorageEngine storageEngine)
        {
            switch (storageEngine)
            {
                case StorageEngine.SqlCe:
                    string directory = Path.Combine(Locations.ActiveCatalogsDirectory, catalogInfo.Id.ToString());
                    string fileName = System.String.Format("{0}.{1}", catalogInfo.Name, FileExtensions.Catalog);
                    string filePath = Path.Combine(directory, fileName);
                    string parentDirectory = Path.GetDirectoryName(filePath);

                    if (String.IsNullOrEmpty(parentDirectory))
                    {
                        throw new ArgumentException("The project directory is invalid.");
                    }

                    var lockFilePath = Path.Combine(parentDirectory, "open.lock");
                    var getLockResult = LockFile.GetLock(lockFilePath, FileEx.Default);

                    // The abandoned case is checked first so that an abandoned lock that could not
                    // be reclaimed is reported with Abandoned set. Any other failure throws
                    // without it.
                    if (getLockResult.Abandoned && !getLockResult.Reclaimed)
                    {
                        throw new ItemLockedException(getLockResult.User) {Abandoned = true};
                    }

                    if (getLockResult.Failed)
                    {
                        throw new ItemLockedException(getLockResult.User);
                    }

                    var openLockFile = getLockResult.LockFile;
                    // The returned catalog receives the open lock file together with the database
                    // path.
                    return new SqlCeCatalog(filePath, openLockFile);
                default:
                    throw new System.InvalidOperationException("The specified storage engine is not supported.");
            }
        }
    }
}
