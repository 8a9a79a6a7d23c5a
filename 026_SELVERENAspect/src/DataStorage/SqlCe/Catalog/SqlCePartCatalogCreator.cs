/*
 * Creates new SQL Server Compact part catalog databases from a schema script embedded as a
 * resource. CreatePartCatalog makes a directory for the catalog, creates the database, takes a
 * lock file, then opens, stamps and returns a SqlCeCatalog after writing info and version files
 * beside it. CreateEmptyPartCatalog creates the database at a given path, stamps its dates and
 * closes it again.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCePartCatalogCreator
    {
        /// <summary>
        /// One creator is reused for every database this instance makes.
        /// </summary>
        private readonly SqlCeDatabaseCreator _creator = new SqlCeDatabaseCreator();

        #region Public Methods

        public SqlCeCatalog CreatePartCatalog(string catalogsDirectory, CatalogInfo catalogInfo)
        {
            if (string.IsNullOrEmpty(catalogsDirectory)) throw new ArgumentNullException("catalogsDirectory");
            #region create new project folder

            var organizer = new CatalogOrganizer(new FileEx(), new DirectoryEx());
            // The organizer chooses the directory from catalogInfo.Id; the file is named after
            // catalogInfo.Name with the catalog extension.
            string catalogDirectory = organizer.OrganizeNewItemDirectory(catalogsDirectory, catalogInfo.Id);
            var projectPath = Path.Combine(catalogDirectory,
                                           string.Format("{0}.{1}", catalogInfo.Name, FileExtensions.Catalog));

            // An existing file stops creation before any database is written.
            if (File.Exists(projectPath))
                throw
                    new Exceptions.ProjectExistsException(
                    "Another project with this name already exists. Try entering a different project name.");
            #endregion

            #region create new database

            IList<string> createCatalogScript = GetSchema();

            _creator.CreateDatabase(projectPath, createCatalogScript);
            // The lock is handed to the returned catalog, so disposing that catalog deletes
            // "open.lock"; the caller owns the returned object.
            LockResult lockResult = LockFile.GetLock(Path.Combine(catalogDirectory, "open.lock"), FileEx.Default);

            var projectInfo = new SqlCeCatalog(projectPath, lockResult.LockFile);
            // Must run before Storage is read, which throws while the pool is closed.
            projectInfo.Open();
            #endregion
            #region update newly created project

            // Creation and last-edited dates share one timestamp.
            catalogInfo.CreationDate = DateTime.Now;
            catalogInfo.LastEditedDate = catalogInfo.CreationDate;
            projectInfo.Storage.Update(catalogInfo);

            #endregion

            organizer.CreateItemInfoFile(catalogDirectory, catalogInfo);

            // The version info is read from the open database, so this step has to follow Open.
            organizer.CreateItemVersionInfoFile(catalogDirectory, catalogInfo.Name, projectInfo.GetProjectVersionInfo());

            return projectInfo;
        }

      // grab the catalog schema from the txt file in the resources folder.
      private static IList<string> GetSchema()
      {
        using (Stream schemaStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SELVEREN.Aspect.Resources.PartCatalogDatabase.FullCatalogSchema.txt"))
        using (var reader = new StreamReader(schemaStream))
        {
          string scripts = reader.ReadToEnd();
          // Splits on every case-sensitive "GO" in the text, not just on separator lines:
          // "A\nGO\nB" gives "A\n" and "\nB".
          string[] createCatalogScriptArray = Regex.Split(scripts, "GO", RegexOptions.Compiled);
          return new List<string>(createCatalogScriptArray);
       }
      }

        public void CreateEmptyPartCatalog(string projectPath, CatalogInfo catalogInfo)
        {
            #region create new database
            if (File.Exists(projectPath))
                throw
                    new Exceptions.ProjectExistsException(
                    "Another project with this name already exists. Try entering a different project name.");

            IList<string> createCatalogScript = GetSchema();


            _creator.CreateDatabase(projectPath, createCatalogScript);

            // No lock file is used here, and the using block closes and disposes the catalog once
            // the dates are saved.
            using (var catalog = new SqlCeCatalog(projectPath, null))
            {
                catalog.Open();
                #region update newly created project

                catalogInfo.CreationDate = DateTime.Now;
                catalogInfo.LastEditedDate = catalogInfo.CreationDate;
                catalog.Storage.Update(catalogInfo);

            }
                #endregion
            #endregion
        }
        #endregion
    }
}
