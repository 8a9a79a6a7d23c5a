/*
 * Builds a map from each project's info to its version info by scanning the project folders under
 * one root directory. The constructor checks its arguments and creates a ProjectOrganizer over the
 * same file and directory abstractions, so both read the same storage. EnumerateItems first lets
 * the organizer act on the root, then lists folders whose names are GUIDs. It checks each folder
 * before reading its info and version info files. A folder that fails a check or a read is left
 * out, so one bad project never stops the scan.
 */
using System;
using System.Collections.Generic;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using System.IO;

    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Data.SqlCe;
    using SELVEREN.Common.Logging;
    using SELVEREN.Common.Storage;

    /// <summary>
    /// A project enumerator
    /// </summary>
    public class SqlCeProjectEnumerator : ISynchableItemEnumerator<ProjectInfo>
    {
        /// <summary>
        /// The directory.
        /// </summary>
        private readonly String _directory;

        /// <summary>
        /// The directory system.
        /// </summary>
        private readonly IDirectory _directorySystem;

        /// <summary>
        /// The file system.
        /// </summary>
        private readonly IFile _fileSystem;

        /// <summary>
        /// The project organizer.
        /// </summary>
        private readonly ProjectOrganizer _projectOrganizer;

        /// <summary>
        /// Initializes a new instance of the <see cref="SqlCeProjectEnumerator"/> class.
        /// </summary>
        /// <param name="directory">The directory.</param>
        /// <param name="fileSystem">The file system.</param>
        /// <param name="directorySystem">The directory system.</param>
        public SqlCeProjectEnumerator(string directory, IFile fileSystem, IDirectory directorySystem)
        {
            // An empty string is rejected here too, and it also raises ArgumentNullException.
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
            _projectOrganizer = new ProjectOrganizer(_fileSystem, _directorySystem);
        }

        /// <summary>
        /// Enumerates the items.
        /// </summary>
        /// <returns>
        /// The enumerate items.
        /// </returns>
        public Dictionary<ProjectInfo, ProjectVersionInfo> EnumerateItems()
        {
            // A missing root yields an empty map rather than an exception, so callers can always
            // iterate the result.
            if (!_directorySystem.Exists(_directory))
            {
                return new Dictionary<ProjectInfo, ProjectVersionInfo>();
            }

            // This runs before the folders are listed, so the listing reflects whatever the
            // organizer has just done to the directory.
            _projectOrganizer.OrganizeItems(_directory);

            var locator = new SynchableItemLocatorService<ProjectInfo>();
            // GetItemDirectories keeps only subfolders whose last path segment parses as a Guid.
            // For example, a folder named "backup" is dropped.
            List<string> projectFolders = locator.GetItemDirectories(_directory, _directorySystem);
            var items = new Dictionary<ProjectInfo, ProjectVersionInfo>();
            
            foreach (string projectFolder in projectFolders)
            {
                try
                {
                    // A locked folder is skipped without logging, while missing, unusable or
                    // inaccessible projects are logged and then skipped.
                    _projectOrganizer.VerifyItemSanity(projectFolder);
                }
                catch (ItemLockedException)
                {
                    continue;
                }
                catch (ProjectMissingException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (ProjectUnusableException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (UnauthorizedAccessException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }
                catch (IOException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    continue;
                }

                try
                {
                    // This is reached only after the sanity check passed. Both files must be read
                    // before anything is added, so a failure on either leaves the map unchanged
                    // for this folder.
                    ProjectInfo projectInfo = _projectOrganizer.GetItemInfoFromItemInfoFile(projectFolder);
                    ProjectVersionInfo projectVersionInfo =
                        _projectOrganizer.GetItemVersionInfoFromItemVersionInfoFile(projectFolder);
                    // Add throws ArgumentException if an equal ProjectInfo is already a key, and
                    // that exception is not caught here.
                    items.Add(
                        projectInfo,
                        projectVersionInfo);
                }
                catch (NullReferenceException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
                catch (IOException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
                catch (UnauthorizedAccessException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                }
            }
            return items;
        }
    }
}
