/*
 * Creates, finds and opens projects under the active project directory. Only the SqlCe storage
 * engine is handled, and any other engine throws InvalidOperationException. CreateProject makes
 * sure the directory exists, builds the project and disposes the returned container at once.
 * GetProject derives the file path from the project's id and name, takes an open.lock file in that
 * folder, and passes the lock to the SqlCeProject it returns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Projects
{
    public static class ProjectFactory
    {
        public static void CreateProject(ProjectInfo projectInfo, StorageEngine storageEngine)
        {
            // The name is trimmed in place on the caller's ProjectInfo, so the stored name has no
            // outer whitespace. A null Name throws here.
            projectInfo.Name = projectInfo.Name.Trim();

            switch (storageEngine)
            {
                case StorageEngine.SqlCe:
                    SqlCeProjectCreator sqlCeProjectCreator = new SqlCeProjectCreator();

                    if (!Directory.Exists(Locations.ActiveProjectDirectory))
                    {
                        Directory.CreateDirectory(Locations.ActiveProjectDirectory);
                    }

                    // The empty using block disposes the new container right away, so creating a
                    // project does not leave it open.
                    using (IDataContainer<ProjectStorage> container = sqlCeProjectCreator.CreateProject(Locations.ActiveProjectDirectory, projectInfo))
                    {
                    }
                    break;
                default:
                    throw new InvalidOperationException("The specified storage engine is not supported.");
            }
        }

        /// <summary>
        /// Searches only the active project directory, and only through the SqlCe enumerator,
        /// whichever engine is in use.
        /// </summary>
        public static Dictionary<ProjectInfo, ProjectVersionInfo> FindLocalProjects()
        {
            var sqlCeProjectEnumerator = new SqlCeProjectEnumerator(Locations.ActiveProjectDirectory, new FileEx(), new DirectoryEx());
            return sqlCeProjectEnumerator.EnumerateItems();
        }
        
        public static IDataContainer<ProjectStorage> GetProject(ProjectInfo projectInfo, StorageEngine storageEngine)
        {
            switch (storageEngine)
            {
                case StorageEngine.SqlCe:
                    // For example, the name Site gives the file Site with the project extension,
                    // inside a folder named after the project id under the active directory.
                    string projectDirectory = Path.Combine(Locations.ActiveProjectDirectory, projectInfo.Id.ToString());
                    string projectFileName = string.Format("{0}.{1}", projectInfo.Name, FileExtensions.Project);
                    string projectPath = Path.Combine(projectDirectory, projectFileName);

                    // GetDirectoryName recovers the project folder from the full path, and an
                    // empty result is rejected before a lock path is built from it.
                    string directory = Path.GetDirectoryName(projectPath);
                    if (string.IsNullOrEmpty(directory))
                    {
                        throw new ArgumentException("The project directory is invalid.");
                    }

                    string lockFilePath = Path.Combine(directory, "open.lock");
                    // An abandoned lock that could not be reclaimed throws ItemLockedException
                    // flagged Abandoned. Any other failure throws ItemLockedException without that
                    // flag. Both carry the lock holder's user. An abandoned lock that was
                    // reclaimed passes through.
                    var lockResult = LockFile.GetLock(lockFilePath, FileEx.Default);
                    if (lockResult.Abandoned && !lockResult.Reclaimed)
                    {
                        throw new ItemLockedException(lockResult.User)
                        {
                            Abandoned = true
                        };
                    }

                    if (lockResult.Failed)
                    {
                        throw new ItemLockedException(lockResult.User);
                    }

                    // The lock is passed to the returned project and is not released here.
                    LockFile openLockFile = lockResult.LockFile;
                    return new SqlCeProject(projectPath, openLockFile);
                default:
                    throw new InvalidOperationException("The specified storage engine is not supported.");
            }
        }
    }
}
