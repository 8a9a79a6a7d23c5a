/*
 * Creates new part catalog databases from a schema script embedded in the assembly.
 * CreatePartCatalog puts the file in a directory organized by catalog Id, takes an open.lock
 * beside it, opens the catalog, stamps creation and edit dates into catalogInfo, stores it, writes
 * info and version files, and returns the catalog still open and holding the lock.
 * CreateEmptyPartCatalog writes a database at a given path with the same schema and catalog info,
 * but takes no lock, writes no extra files and closes the catalog before returning. Both throw
 * ProjectExistsException rather than overwrite an existing file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using SELVEREN.Aspect.Exceptions;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCePartCatalogCreator
    {
        private readonly SqlCeDatabaseCreator _creator = new SqlCeDatabaseCreator();

        public SqlCeCatalog CreatePartCatalog(string catalogsDirectory, CatalogInfo catalogInfo)
        {
            if (string.IsNullOrEmpty(catalogsDirectory))
            {
                throw new ArgumentNullException("catalogsDirectory");
            }

            const string template = "{0}.{1}";

            var catalogOrganizer = new CatalogOrganizer(new FileEx(), new DirectoryEx());

            var dir = catalogOrganizer.OrganizeNewItemDirectory(catalogsDirectory, catalogInfo.Id);

            // The file is named from the catalog name and the catalog extension; a Name of "Poles"
            // gives "Poles." followed by FileExtensions.Catalog inside the Id directory.
            var catalogPath = Path.Combine(dir,
                                           string.Format(template, catalogInfo.Name, FileExtensions.Catalog));

            if (File.Exists(catalogPath))
            {
                throw new ProjectExistsException(
                    "Another project with this name already exists. Try entering a different project name.");
            }
            var schema = GetSchema();
            _creator.CreateDatabase(catalogPath, schema);

            //create the lock
            var activeCatlog = LockFile.GetLock(Path.Combine(dir, "open.lock"), FileEx.Default);
            // The catalog is given the lock's LockFile, so disposing the returned catalog deletes
            // open.lock.
            var catalog = new SqlCeCatalog(catalogPath, activeCatlog.LockFile);

            // Open must come before Storage is used, because Storage throws while the connection
            // pool is closed.
            catalog.Open();

            // Both dates get the same DateTime.Now value, so a new catalog shows no edits after
            // creation.
            catalogInfo.CreationDate = DateTime.Now;
            catalogInfo.LastEditedDate = catalogInfo.CreationDate;

            catalog.Storage.Update(catalogInfo);

            catalogOrganizer.CreateItemInfoFile(dir, catalogInfo);

            // The version info is read from the open database, so this must follow Open.
            catalogOrganizer.CreateItemVersionInfoFile(dir, catalogInfo.Name, catalog.GetProjectVersionInfo());

            return catalog;
        }

        private static IList<string> GetSchema()
        {
            const string schemaLocation = "SELVEREN.Aspect.Resources.PartCatalogDatabase.FullCatalogSchema.txt";
            const string delimiter = "GO";

            using (Stream resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(schemaLocation))
            using (StreamReader resourceReader = new StreamReader(resourceStream))
            {
                string script = resourceReader.ReadToEnd();

                // Regex.Split cuts at each occurrence of the characters GO, case-sensitively; the
                // pieces, with their surrounding whitespace and any empty ones, are passed to
                // CreateDatabase as the statements.
                var individualStatements = Regex.Split(script, delimiter, 
                    RegexOptions.Compiled);

                return new List<string>(individualStatements);
            }
        }

        public void CreateEmptyPartCatalog(string projectPath, CatalogInfo catalogInfo)
        {
            if (File.Exists(projectPath))
            {
                throw new ProjectExistsException("Another project with this name already exists. Try entering a different project name.");
            }

            var schema = GetSchema();
            _creator.CreateDatabase(projectPath, schema);

            // Disposing at the end of this block closes the connection pool; with a null lock file
            // there is no lock to delete.
            using(var catalog = new SqlCeCatalog(projectPath, null))
            {
                catalog.Open();

                catalogInfo.CreationDate = DateTime.Now;
                catalogInfo.LastEditedDate = catalogInfo.CreationDate;

                catalog.Storage.Update(catalogInfo);
            }
        }
    }
}
