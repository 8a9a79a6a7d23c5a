namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlServerCe;
    using Common.Data.SqlCe;
    using Common.Data.SqlCe.Exceptions;
    using Common.Logging;
    using Common.Storage;
    using Features.Catalog;
    using Projects;

    /// <summary>
    /// Used to find Catalog files within the Projects directory.
    /// </summary>
    public class SqlCeCatalogEnumerator : ISynchableItemEnumerator<CatalogInfo>
    {
        private readonly IFile _fileSystem;
        private readonly IDirectory _directorySystem;
        private readonly CatalogOrganizer _catalogOrganizer;
        private readonly string _directory;

        /// <summary>
        /// Instantiates the SqlCeCatalogEnumerator.
        /// </summary>
        /// <param name="directory">The directory to look at to find the catalogs.</param>
        /// <param name="fileSystem">The File interface that will be used.</param>
        /// <param name="directorySystem">The File interface that will be used.</param>
        /// <exception cref="ArgumentNullException">directory, fileSystem, or directorySystem is null.</exception>
        public SqlCeCatalogEnumerator(
            string directory,
            IFile fileSystem,
            IDirectory directorySystem)
        {
            // An empty directory string is rejected the same way as null.
            if (string.IsNullOrEmpty(directory))
            {
                throw new ArgumentNullException("directory");
            }

            if (fileSystem == null)
            {
                throw new ArgumentNullException("fileSystem");
            }

			if (directorySystem == null)
            {
                throw new ArgumentNullException("directorySystem");
            }

            _fileSystem = fileSystem;
            _directorySystem = directorySystem;
            _directory = directory;
            _catalogOrganizer = new CatalogOrganizer(_fileSystem, _directorySystem);
        }

        /// <summary>
        /// Enumerates all the catalogs of the SqlCeCatalogEnumerator's directory.
        /// </summary>
        /// <returns>A collection of CatalogInfo and ProjectVersionInfo.  The CatalogInfo is the unique
        /// metadata information that all Item share: path, version type, name, etc.  The ProjectVersionInfo
        /// is the SqlCeCatalog's auditing version information.</returns>
        public Dictionary<CatalogInfo, ProjectVersionInfo> EnumerateItems()
        {
            // A missing directory gives an empty dictionary instead of an exception.
            if (!_directorySystem.Exists(_directory))
            {
                return new Dictionary<CatalogInfo, ProjectVersionInfo>();
            }

            // Items are organized before directories are listed, so the listing sees the organized
            // layout.
            _catalogOrganizer.OrganizeItems(_directory);

            var catalogLocatorService = new SynchableItemLocatorService<CatalogInfo>();
            var itemDirectories = catalogLocatorService.GetItemDirectories(_directory, _directorySystem);

            var projects = new Dictionary<CatalogInfo, ProjectVersionInfo>();

            foreach (var itemDirectory in itemDirectories)
            {
                try
                {
                    // Any directory that fails the sanity check is skipped; a locked item is
                    // skipped without logging, the others are logged.
                    _catalogOrganizer.VerifyItemSanity(itemDirectory);
                }
                catch (ItemLockedException)
                {
                    continue;
                }
                catch (ProjectMissingException ex)
                {
                    // Fatal-esque that the project is missing why does the db file exist?
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (ProjectUnusableException ex)
                {
                    // don't add this project to the list
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (SqlCeSchemaUpdateException ex)
                {
                    // don't add this project to the list, shouldn't ever really happen
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (UnauthorizedAccessException ex)
                {
                    // don't add this project to the list, something is wrong with the security properties
                    // on the file/directory
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (System.IO.IOException ex)
                {
                    // don't add this project to the list, something is wrong with the file/directory
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                
                try
                {
                    var catalogInfo = _catalogOrganizer.GetItemInfoFromItemInfoFile(itemDirectory);
                    var catalogVersionInfo = _catalogOrganizer.GetItemVersionInfoFromItemVersionInfoFile(itemDirectory);

                    // Dictionary.Add throws ArgumentException for a duplicate CatalogInfo, and no
                    // catch below handles it, so it escapes the method.
                    projects.Add(catalogInfo, catalogVersionInfo);
                }
                catch (NullReferenceException ex)
                {
                    // A failed read of the info files is logged and that catalog is left out; the
                    // loop moves on to the next directory.
                    ErrorLogger.Error(ex.Message, ex);
                }
                catch (System.IO.IOException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
                catch (UnauthorizedAccessException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
            }

            return projects;
        }
    }
}
