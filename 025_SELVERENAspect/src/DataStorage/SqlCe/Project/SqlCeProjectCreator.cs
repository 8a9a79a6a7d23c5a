/*
 * Creates new project database files. Each path is first checked to be unused, then built from the
 * embedded schema script split into batches, then opened as an SqlCeProject to store the
 * ProjectInfo with new creation and edit dates. CreateEmptyProject uses a path given by the caller
 * and closes the project when done. CreateProject lays out a directory under the projects folder,
 * takes a lock file there, writes the item info files and returns the project still open.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using SELVEREN.Aspect.Exceptions;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Storage;
using SELVEREN.Common.Data.SqlCe;
using System.Text.RegularExpressions;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeProjectCreator
    {
        /// <summary>
        /// Shared by both creation methods; it receives the path and the schema batches.
        /// </summary>
        private readonly SqlCeDatabaseCreator _creator = new SqlCeDatabaseCreator();

        /// <summary>
        /// Given a project path, creates and empty project with it.
        /// </summary>
        /// <param name="projectPath">Use the exact project path-it is the one that will be used</param>
        /// <param name="projectInfo"></param>
        /// <exception cref="ProjectExistsException"></exception>
        public void CreateEmptyProject(string projectPath, ProjectInfo projectInfo)
        {
            // An existing file is never overwritten; the caller gets ProjectExistsException and
            // must choose another name.
            if (File.Exists(projectPath))
            {
                throw new ProjectExistsException("Another project with this name already exists. Try entering a different project name.");
            }

            IList<string> schema = GetSchema();
            _creator.CreateDatabase(projectPath, schema);

            // Opened without a lock file and disposed at the end of the block, so the project is
            // closed when this method returns.
            using (var sqlCeProject = new SqlCeProject(projectPath, null))
            {
                sqlCeProject.Open();
                // Both dates take the same instant, so a new project starts with LastEditedDate
                // equal to CreationDate.
                projectInfo.CreationDate = DateTime.Now;
                projectInfo.LastEditedDate = projectInfo.CreationDate;
                sqlCeProject.Storage.Update(projectInfo);
            }
        }

        /// <summary>
        /// Creates an empty project in a standard location below the projects directory.
        /// </summary>
        /// <param name="projectsDirectory">top level directory where projects should be stored</param>
        /// <param name="projectInfo"></param>
        /// <exception cref="ProjectExistsException"></exception>
        /// <returns></returns>
        public SqlCeProject CreateProject(string projectsDirectory, ProjectInfo projectInfo)
        {
            // ArgumentNullException is thrown for an empty string as well as for null.
            if (string.IsNullOrEmpty(projectsDirectory))
            {
                throw new ArgumentNullException("projectsDirectory");
            }

            var projectOrganizer = new ProjectOrganizer(new FileEx(), new DirectoryEx());
            // The directory comes from projectsDirectory and the project's Id. The file inside it
            // is named after the project: for example, Name "Site" gives "Site." followed by the
            // project extension.
            string projectDirectory = projectOrganizer.OrganizeNewItemDirectory(projectsDirectory, projectInfo.Id);
            string projectPath = Path.Combine(projectDirectory, string.Format("{0}.{1}", projectInfo.Name, FileExtensions.Project));

            if (File.Exists(projectPath))
            {
                throw new ProjectExistsException("Another project with this name already exists. Try entering a different project name.");
            }
            IList<string> schema = GetSchema();
            _creator.CreateDatabase(projectPath, schema);

            // The lock file is placed next to the database and passed to the project. The returned
            // project stays open, so the caller is responsible for disposing it.
            LockResult lockResult = LockFile.GetLock(Path.Combine(projectDirectory, "open.lock"), FileEx.Default);
            var sqlCeProject = new SqlCeProject(projectPath, lockResult.LockFile);
            sqlCeProject.Open(); 
            projectInfo.CreationDate = DateTime.Now;
            projectInfo.LastEditedDate = projectInfo.CreationDate;
            sqlCeProject.Storage.Update(projectInfo);
            // The info files are written after the database holds the ProjectInfo, and the version
            // info is taken from the opened database.
            projectOrganizer.CreateItemInfoFile(projectDirectory, projectInfo);
            projectOrganizer.CreateItemVersionInfoFile(projectDirectory, projectInfo.Name, sqlCeProject.GetProjectVersionInfo());
            return sqlCeProject;
        }

        private static IList<string> GetSchema()
        {
            // Read from this assembly's embedded resources. If the resource name does not match,
            // the stream is null and the StreamReader constructor throws.
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SELVEREN.Aspect.Resources.ProjectDatabase.FullProjectSchema.txt"))
            {
                using (var reader = new StreamReader(stream))
                {
                    string schema = reader.ReadToEnd();
                    // Splits the script into command batches at each occurrence of the text GO,
                    // case-sensitive; for example, "A;GO B;" yields "A;" and " B;".
                    string[] schemaLines = Regex.Split(schema, "GO", RegexOptions.Compiled);
                    return new List<string>(schemaLines);
                }
            }
        }
    }
}
