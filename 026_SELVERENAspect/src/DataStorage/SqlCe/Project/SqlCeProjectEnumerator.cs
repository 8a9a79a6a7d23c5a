/*
 * Lists the projects found under one directory, pairing each project's info with its version info.
 * EnumerateItems first lets a ProjectOrganizer tidy the directory, then asks a
 * SynchableItemLocatorService for candidate project folders, checks each one with VerifyItemSanity
 * and reads its two info files. Folders that fail a check or a read are skipped, and most of these
 * failures are logged, so one bad project does not stop the rest from being listed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    /// <summary>
    /// The sql ce project enumerator class.
    /// </summary>
    public class SqlCeProjectEnumerator : ISynchableItemEnumerator<ProjectInfo>
    {
        private readonly string _directory;
        private readonly IDirectory _directorySystem;
        private readonly IFile _fileSystem;
        private readonly ProjectOrganizer _projectOrganizer;
 
        /// <summary>
        /// Initializes a new instance of the <see cref="SqlCeProjectEnumerator"/> class.
        /// </summary>
        /// <param name="directory">
        /// The directory.
        /// </param>
        /// <param name="fileSystem">
        /// The file system.
        /// </param>
        /// <param name="directorySystem">
        /// The directory system.
        /// </param>
        /// <exception cref="ArgumentNullException">
        /// Thrown when directory, fileSystem, or directorySystem is null.
        /// </exception>
        public SqlCeProjectEnumerator(string directory, IFile fileSystem, IDirectory directorySystem)
        {
            // Because of IsNullOrEmpty, an empty directory string is also rejected with
            // ArgumentNullException, not just null.
            if (string.IsNullOrEmpty(directory))
                throw new ArgumentNullException("directory");

            if (fileSystem == null)
                throw new ArgumentNullException("fileSystem");

            if (directorySystem == null)
                throw new ArgumentNullException("directorySystem");

            _fileSystem = fileSystem;
            _directorySystem = directorySystem;
            _directory = directory;
            // The organizer is built from the same file and directory abstractions and is reused
            // across every EnumerateItems call.
            _projectOrganizer = new ProjectOrganizer(_fileSystem,_directorySystem);
        }

        /// <summary>
        /// Enumerates the items.
        /// </summary>
        /// <returns></returns>
        public Dictionary<ProjectInfo,ProjectVersionInfo>  EnumerateItems()
        {
            // A missing root directory yields an empty dictionary rather than an exception.
            if (!_directorySystem.Exists(_directory))
                return new Dictionary<ProjectInfo, ProjectVersionInfo>();

            // Organizing runs before the locator scan, so the directory list reflects whatever
            // OrganizeItems changed.
            _projectOrganizer.OrganizeItems(_directory);

            var locator = new SynchableItemLocatorService<ProjectInfo>();
            List<string> projectDirectories = locator.GetItemDirectories(_directory, _directorySystem);

            var projectList = new Dictionary<ProjectInfo, ProjectVersionInfo>();

            foreach (string projectDirectory in projectDirectories)
            {
                try
                {
                    // A locked project is skipped without logging. Missing, unusable,
                    // access-denied and I/O failures are logged and skipped. Any other exception
                    // type propagates out of EnumerateItems.
                    _projectOrganizer.VerifyItemSanity(projectDirectory);
                }
                catch(ItemLockedException)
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

                ProjectInfo projectInfo;
                ProjectVersionInfo projectVersionInfo;

                // Both files are read before Add, so a project is added only when both reads
                // succeed. A failed read is logged and the folder is dropped.
                try
                {
                    projectInfo = _projectOrganizer.GetItemInfoFromItemInfoFile(projectDirectory);
                    projectVersionInfo = _projectOrganizer.GetItemVersionInfoFromItemVersionInfoFile(projectDirectory);
                    
                    // If a later folder yields a ProjectInfo equal to one already added, Add
                    // throws ArgumentException, which none of these catch clauses handle.
                    projectList.Add(projectInfo, projectVersionInfo);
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

            return projectList;
        }
    }
}
