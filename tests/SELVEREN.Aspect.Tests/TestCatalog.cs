/*
 * Builds a part catalog on disk for a test and loads it into a CatalogManager, exposing the
 * storage of the manager's current catalog; Dispose disposes the manager and then deletes the
 * catalog's folder.
 */
using System;
using System.IO;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.Tests
{
    /// <summary>
    /// A catalog made through the library's factory in the program's catalog folder and loaded in
    /// a catalog manager, removed when disposed.
    /// </summary>
    internal sealed class TestCatalog : IDisposable
    {
        public TestCatalog(string name)
        {
            Info = CatalogInfo.New();
            Info.Name = name;
            Info.CreatedBy = "tester";
            CatalogFactory.CreateCatalog(Info, StorageEngine.SqlCE);
            // The catalog's folder is named by its id under the active catalogs directory, and
            // this is the folder Dispose deletes.
            Directory = Path.Combine(Locations.ActiveCatalogsDirectory, Info.Id.ToString());
            Manager = new CatalogManager();
            Manager.RefreshCatalogs();
            Manager.LoadPartCatalog(Info.Id);
        }

        public CatalogInfo Info { get; private set; }

        public string Directory { get; private set; }

        public CatalogManager Manager { get; private set; }

        public CatalogStorage Storage
        {
            // Read through CurrentCatalog on every access rather than stored, so it follows
            // whichever catalog the manager has current.
            get { return Manager.CurrentCatalog.Storage; }
        }

        public void Dispose()
        {
            Manager.Dispose();
            // A folder that is already gone is skipped instead of being deleted again.
            if (System.IO.Directory.Exists(Directory))
            {
                System.IO.Directory.Delete(Directory, true);
            }
        }
    }
}
