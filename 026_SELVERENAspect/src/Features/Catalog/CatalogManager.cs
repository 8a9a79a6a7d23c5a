/*
 * Tracks the catalog databases found under a folder and the one catalog that is currently open.
 * RefreshCatalogs asks the enumerator for every catalog with its version info and applies
 * CatalogFilter. It then fills ExistingCatalogs and UsableCatalogs, which is the subset at the
 * current storage version. LoadPartCatalog by id picks from UsableCatalogs, so RefreshCatalogs has
 * to run first. The open container is owned here and is disposed when it is replaced or when the
 * manager is disposed.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Data;
    using SELVEREN.Common.Data.SqlCe;
    using SELVEREN.Common.Storage;

    public class CatalogManager : IDisposable, ICatalogManager
    {
        #region Private Fields

        private SqlCeCatalogEnumerator _catalogEnumerator;
        private string _catalogPath;

        #endregion Private Fields

        #region Public Constructors

        public CatalogManager()
        {
            // Goes through the property setter so that the enumerator is built for the default
            // folder.
            CatalogPath = Locations.ActiveCatalogsDirectory;
        }

        #endregion Public Constructors

        #region Public Properties

        public string CatalogPath
        {
            get
            {
                return _catalogPath;
            }
            set
            {
                _catalogPath = value;
                // Each new path gets a fresh enumerator, but the lists are not rebuilt until
                // RefreshCatalogs is called again.
                _catalogEnumerator = new SqlCeCatalogEnumerator(_catalogPath, new FileEx(), new DirectoryEx());
            }
        }

        public IDataContainer<CatalogStorage> CurrentCatalog { get; private set; }

        public Guid CurrentPartCatalogId
        {
            get
            {
                return CurrentPartCatalogInfo != null ? CurrentPartCatalogInfo.Id : Guid.Empty;
            }
        }

        public CatalogInfo CurrentPartCatalogInfo { get; private set; }

        public IList<CatalogInfo> ExistingCatalogs { get; private set; }

        public IList<CatalogInfo> UsableCatalogs { get; private set; }

        #endregion Public Properties
        public Func<CatalogInfo, bool> CatalogFilter { get; set; }

        #region Public Methods

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        public bool HasExistingCatalog(Guid catalogId)
        {
            return ExistingCatalogs != null && ExistingCatalogs.FirstOrDefault(ci => ci.Id == catalogId) != null;
        }

        public bool HasUsableCatalog(Guid catalogId)
        {
            return UsableCatalogs != null && UsableCatalogs.FirstOrDefault(ci => ci.Id == catalogId) != null;
        }

        public void LoadPartCatalog(IDataContainer<CatalogStorage> catalog)
        {
            // The previous container is disposed before the new one replaces it, since this
            // manager owns it.
            if (CurrentCatalog != null)
            {
                CurrentCatalog.Dispose();
                CurrentCatalog = null;
            }

            CurrentCatalog = catalog;
            CurrentCatalog.Open();

            CurrentPartCatalogInfo = CurrentCatalog.Storage.GetCatalogInfo();
        }

        public void LoadPartCatalog(Guid catalogId)
        {
            // With nothing loaded, CurrentPartCatalogId is Guid.Empty, so a call with Guid.Empty
            // returns here. A request to reload the catalog that is already open is skipped as
            // well.
            if (catalogId == CurrentPartCatalogId)
            {
                return;
            }
            // The lookup is in UsableCatalogs, so a catalog at an older version throws below even
            // when it is listed in ExistingCatalogs.
            var selectedCatalog = UsableCatalogs.FirstOrDefault(ci => ci.Id == catalogId);
            if (selectedCatalog == null)
            {
                throw new InvalidOperationException("The id does not belong to an existing catalog.");
            }
            var catalog = CatalogFactory.GetCatalog(selectedCatalog, StorageEngine.SqlCe);

            LoadPartCatalog(catalog);
        }

        public void RefreshCatalogs()
        {
            var existingCatalogs = _catalogEnumerator.EnumerateItems();
            if (CatalogFilter != null)
            {
                // The filter sees only the CatalogInfo key. The result is rebuilt into a
                // dictionary so that each entry's version info stays paired with it.
                existingCatalogs = existingCatalogs.Where(item => CatalogFilter(item.Key)).ToDictionary(item => item.Key, item => item.Value);
            }
            var catalogInfoList = new List<CatalogInfo>();
            var currentVersionCatalogInfoList = new List<CatalogInfo>();
            foreach (var catalog in existingCatalogs)
            {
                catalogInfoList.Add(catalog.Key);

                var versionInfo = catalog.Value;
                if (versionInfo.ProjectVersion == SqlCeCatalogStorage.CurrentVersion)
                {
                    currentVersionCatalogInfoList.Add(catalog.Key);
                }
            }

            // The open catalog is kept in both lists even if the enumerator no longer reports it,
            // or reports it at another version. Contains uses CatalogInfo value equality, so an
            // equal entry is not added twice.
            if (CurrentPartCatalogInfo != null)
            {
                if (!currentVersionCatalogInfoList.Contains(CurrentPartCatalogInfo))
                {
                    currentVersionCatalogInfoList.Add(CurrentPartCatalogInfo);
                }

                if (!catalogInfoList.Contains(CurrentPartCatalogInfo))
                {
                    catalogInfoList.Add(CurrentPartCatalogInfo);
                }
            }

            // Both lists are ordered by Name; for example, entries named B and A come out as A, B.
            catalogInfoList.Sort((a, b) => a.Name.CompareTo(b.Name));
            currentVersionCatalogInfoList.Sort((a, b) => a.Name.CompareTo(b.Name));
            ExistingCatalogs = catalogInfoList;
            UsableCatalogs = currentVersionCatalogInfoList;
        }

        public void UnloadCurrentCatalog()
        {
            if (CurrentCatalog != null)
            {
                CurrentCatalog.Dispose();
            }
            // Clearing the info makes CurrentPartCatalogId return Guid.Empty, so a later
            // LoadPartCatalog with the same id loads the catalog again.
            CurrentPartCatalogInfo = null;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (CurrentCatalog != null)
                {
                    CurrentCatalog.Dispose();
                    CurrentCatalog = null;
                }
            }
        }

        #endregion Public Methods
    }
}
