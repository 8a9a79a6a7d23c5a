/*
 * Builds and opens catalog containers by storage engine; only SqlCe is handled, and any other
 * engine throws InvalidOperationException. CreateCatalog trims the name, creates the catalog under
 * the active catalogs directory and disposes it at once, which closes it and deletes its lock.
 * GetCatalog derives the catalog file path from the catalog's Id and Name, decides whether that
 * path lies on a UNC share or network drive, and takes the directory's open.lock, throwing
 * ItemLockedException when the lock is not obtained. For network locations it returns a
 * SqlCeNetworkedCatalog working from a local cache directory; otherwise it returns a plain
 * SqlCeCatalog. Either container receives the lock.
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
        /// <summary>
        /// Creates a new catalog of the specified storage engine.
        /// </summary>
        /// <param name="catalogInfo">
        /// The catalog that will be created.
        /// </param>
        /// <param name="storageEngine">
        /// The storage engine the project will use.
        /// </param>
        public static void CreateCatalog(CatalogInfo catalogInfo, StorageEngine storageEngine)
        {
            // The trimmed name becomes the file name, and GetCatalog later rebuilds the path from
            // Name, so "  Poles " is stored and found as "Poles".
            catalogInfo.Name = catalogInfo.Name.Trim();

            switch (storageEngine)
            {
                case StorageEngine.SqlCe:
                    var projectCreator = new SqlCePartCatalogCreator();

                    if (!Directory.Exists(Locations.ActiveProjectDirectory))
                    {
                        Directory.CreateDirectory(Locations.ActiveProjectDirectory);
                    }

                    var aspectProject = projectCreator.CreatePartCatalog(Locations.ActiveCatalogsDirectory, catalogInfo);
                    // Disposing releases the open.lock taken during creation, so a later
                    // GetCatalog can take the lock.
                    aspectProject.Dispose();
                    break;

                default:
                    throw new InvalidOperationException("The specified storage engine not supported.");
            }
        }

        /// <summary>
        /// Gets the catalog at the specified location of the specified storage engine
        /// </summary>
        /// <param name="catalogInfo"></param>
        /// <param name="storageEngine">
        /// The storage engine the project is using.
        /// </param>
        /// <returns></returns>
        /// <exception cref="ArgumentException" />
        /// <exception cref="InvalidOperationException">
        /// Unsupported storage engine.
        /// </exception>
        public static IDataContainer<CatalogStorage> GetCatalog(CatalogInfo catalogInfo, StorageEngine storageEngine)
        {
            // Relative to the local application data folder; the cache for a catalog is that
            // folder plus Aspect\Catalogs\{Id}.
            const string archiveStore = "Aspect\\Catalogs";

            switch (storageEngine)
            {
                case StorageEngine.SqlCe:
                    var catalogPath = Path.Combine(Locations.ActiveCatalogsDirectory, catalogInfo.Id.ToString());
                    var catalogFileName = string.Format("{0}.{1}", catalogInfo.Name, FileExtensions.Catalog);
                    var dotCatalogFilePath = Path.Combine(catalogPath, catalogFileName);
                    var fileInfo = new FileInfo(dotCatalogFilePath);

                    bool isUncCatalog = false;
                    string pathToCache = Path.Combine(
                        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                        archiveStore, catalogInfo.Id.ToString());

                    Uri uri;
                    // A root such as \\server\share\ parses as a UNC URI; a drive root such as Z:\
                    // is not UNC, so its DriveInfo is checked for a network drive instead. A root
                    // that does not parse leaves isUncCatalog false.
                    if (fileInfo.Directory != null
                        && Uri.TryCreate(fileInfo.Directory.Root.FullName, UriKind.Absolute, out uri))
                    {
                        if (uri.IsUnc)
                        {
                            isUncCatalog = true;
                        }
                        else
                        {
                            var driveInfo = new DriveInfo(fileInfo.Directory.Root.FullName);
                            if (driveInfo.DriveType == DriveType.Network)
                            {
                                isUncCatalog = true;
                            }
                        }
                    }

                    var directory = Path.GetDirectoryName(dotCatalogFilePath);
                    // GetDirectoryName gives null or empty for a root path, which cannot hold the
                    // lock file.
                    if (string.IsNullOrEmpty(directory))
                    {
                        throw new ArgumentException("The project directory is invalid.");
                    }

                    var openLock = Path.Combine(directory, "open.lock");

                    var lockResult = LockFile.GetLock(openLock, FileEx.Default);

                    // An abandoned lock that was not reclaimed is reported with Abandoned set, and
                    // this check comes before Failed so that case is not reported as a plain lock
                    // failure.
                    if (lockResult.Abandoned && !lockResult.Reclaimed)
                    {
                        throw new ItemLockedException(lockResult.User) { Abandoned = true };
                    }

                    if (lockResult.Failed)
                    {
                        throw new ItemLockedException(lockResult.User);
                    }

                    var aspectLock = lockResult.LockFile;

                    if (isUncCatalog)
                    {
                        // A cache directory is copied back over the catalog directory only when
                        // the lock was reclaimed, and the cache is deleted afterwards.
                        if (lockResult.Reclaimed && DirectoryEx.Default.Exists(pathToCache))
                        {
                            var cacheLock = PathEx.Default.Combine(pathToCache, "open.lock");
                            if (FileEx.Default.Exists(cacheLock))
                            {
                                // The cache's own open.lock is removed first so it is not copied
                                // into the catalog directory alongside the lock just taken.
                                FileEx.Default.Delete(cacheLock);
                            }
                            DirectoryEx.Default.CopyDirectory(pathToCache, catalogPath, true);
                            DirectoryEx.Default.Delete(pathToCache, true);
                        }

                        // The networked catalog is given the cache file path plus the real catalog
                        // directory and the lock.
                        return new SqlCeNetworkedCatalog(Path.Combine(pathToCache, catalogFileName), catalogPath, aspectLock);
                    }
                    
                    return new SqlCeCatalog(dotCatalogFilePath, aspectLock);

                default:
                    throw new InvalidOperationException("The specified storage engine is not supported.");
            }
        }
    }
}
