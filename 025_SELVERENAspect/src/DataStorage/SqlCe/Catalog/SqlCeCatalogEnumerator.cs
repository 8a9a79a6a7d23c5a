/*
 * Lists the catalogs stored under one root directory and pairs each catalog's info with its
 * version info. EnumerateItems first has the catalog organizer organize the root, then gets the
 * per-item directories from the locator service, checks each directory with VerifyItemSanity, and
 * reads the two info files of those that pass. A directory whose check or read throws one of the
 * caught exceptions is dropped and the rest carry on; locked items are dropped without a log
 * entry. A missing root gives an empty dictionary.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    /// <summary>
    /// Responsible for traversing the catalog directory structure and enumerating the catalogs found within.
    /// </summary>
    public class SqlCeCatalogEnumerator : ISynchableItemEnumerator<CatalogInfo>
    {
        /// <summary>
        /// Built in the constructor over the same file and directory abstractions; it organizes the
        /// root, checks each directory and reads its info files.
        /// </summary>
        private readonly SELVEREN.Aspect.Features.Catalog.CatalogOrganizer _catalogOrganizer;
        private readonly string _directory;
        private readonly IDirectory _directorySystem;
        private readonly IFile _fileSystem;

        /// <summary>
        /// Construct a SqlCeCatalogEnumerator.
        /// </summary>
        /// <param name="directory">The directory of the catalogs to enumerate.</param>
        /// <param name="fileSystem"></param>
        /// <param name="directorySystem"></param>
        public SqlCeCatalogEnumerator(string directory, IFile fileSystem, IDirectory directorySystem)
        {
            // An empty string is rejected too, though it is reported as ArgumentNullException.
            if (string.IsNullOrEmpty(directory)) throw new ArgumentNullException("directory");
            if (fileSystem == null) throw new ArgumentNullException("fileSystem");
            if (directorySystem == null) throw new ArgumentNullException("directorySystem");

            _fileSystem = fileSystem;
            _directorySystem = directorySystem;
            _directory = directory;
            // The organizer shares the injected file and directory objects, so substitutes passed
            // in also govern everything the organizer touches.
            _catalogOrganizer = new CatalogOrganizer(_fileSystem, _directorySystem);
        }

        /// <summary>
        /// Get the catalogs to enumerate.
        /// </summary>
        /// <returns></returns>
        public Dictionary<CatalogInfo, ProjectVersionInfo> EnumerateItems()
        {
            // Returns before OrganizeItems runs, so nothing under a missing root is touched.
            if (!_directorySystem.Exists(_directory)) return new Dictionary<CatalogInfo, ProjectVersionInfo>();

            // Runs before the directories are listed, so the list reflects whatever organizing
            // changed.
            _catalogOrganizer.OrganizeItems(_directory);

            var synchableItemLocatorService = new SynchableItemLocatorService<CatalogInfo>();
            List<string> projectDirectories = synchableItemLocatorService.GetItemDirectories(_directory, _directorySystem);

            var returnValue = new Dictionary<CatalogInfo, ProjectVersionInfo>();

            foreach (var ctlgDir in projectDirectories)
            {
                // Make sure project is a good'in
                try
                {
                    // This check signals an unusable item by throwing; each catch below moves on
                    // to the next directory without reading any files.
                    _catalogOrganizer.VerifyItemSanity(ctlgDir);
                }
                catch (ItemLockedException)
                {
                    // A locked item is skipped silently, unlike the other failures, which are
                    // logged.
                    continue;
                }
                catch (ProjectMissingException pmEx)
                {
                    // Missing, unusable, schema-update, access and I/O failures are all logged
                    // with the exception and the directory is skipped.
                    ErrorLogger.Error(pmEx.Message, pmEx);
                    continue;
                }
                catch (ProjectUnusableException puEx)
                {
                    ErrorLogger.Error(puEx.Message, puEx);
                    continue;
                }
                catch (SqlCeSchemaUpdateException uEx)
                {
                    ErrorLogger.Error(uEx.Message, uEx);
                    continue;
                }
                catch (UnauthorizedAccessException aEx)
                {
                    ErrorLogger.Error(aEx.Message, aEx);
                    continue;
                }
                catch (IOException ioEx)
                {
                    ErrorLogger.Error(ioEx.Message, ioEx);
                    continue;
                }

                // A second guard for reading the info files: a null reference, I/O or access
                // failure here logs and drops only this directory.
                try
                {
                    // Load the project and project version info
                    var projectInfo = _catalogOrganizer.GetItemInfoFromItemInfoFile(ctlgDir);
                    var projectVersionInfo = _catalogOrganizer.GetItemVersionInfoFromItemVersionInfoFile(ctlgDir);

                    // Dictionary.Add throws ArgumentException when two directories give equal
                    // CatalogInfo keys; that exception is not caught here, so it ends the whole
                    // enumeration.
                    returnValue.Add(projectInfo, projectVersionInfo);
                }
                catch (NullReferenceException nrEx)
                {
                    ErrorLogger.Error(nrEx.Message, nrEx);
                }
                catch (IOException ioEx)
                {
                    ErrorLogger.Error(ioEx.Message, ioEx);
                }
                catch (UnauthorizedAccessException uEx)
                {
                    ErrorLogger.Error(uEx.Message, uEx);
                }
            }

            // Holds only directories that passed both the sanity check and the info file reads.
            return returnValue;
        }
    }
}
