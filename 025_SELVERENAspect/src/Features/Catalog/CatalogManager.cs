/*
 * Tracks the catalogs found under a directory and keeps at most one part catalog open.
 * RefreshCatalogs reads the directory through the enumerator, applies CatalogFilter, and rebuilds
 * ExistingCatalogs and UsableCatalogs. LoadPartCatalog by id looks only in UsableCatalogs, so
 * RefreshCatalogs must run first. Loading disposes any open catalog before opening the new one,
 * and CurrentPartCatalogInfo drives the id checks.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SELVEREN.Aspect.DataStorage.SqlCe.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Features.Catalog
{
  public class CatalogManager : IDisposable, ICatalogManager
  {
    private string _catalogPath;
    private SqlCeCatalogEnumerator _catalogEnumerator;

    public CatalogManager()
    {
      CatalogPath = Locations.ActiveCatalogsDirectory;
    }

    public string CatalogPath
    {
      get { return _catalogPath; }
      set
      {
        _catalogPath = value;
        // Each new path gets a fresh enumerator, but the lists already built stay as they are
        // until RefreshCatalogs is called again.
        _catalogEnumerator = new SqlCeCatalogEnumerator(_catalogPath, new FileEx(), new DirectoryEx());
      }
    }

    public IDataContainer<CatalogStorage> CurrentCatalog { get; private set; }

    public Guid CurrentPartCatalogId
    {
      get
      {
        if (CurrentPartCatalogInfo != null)
          return CurrentPartCatalogInfo.Id;

        return Guid.Empty;
      }
    }

    public CatalogInfo CurrentPartCatalogInfo { get; private set; }

    public IList<CatalogInfo> ExistingCatalogs { get; private set; }

    public IList<CatalogInfo> UsableCatalogs { get; private set; }

    public Func<CatalogInfo, bool> CatalogFilter { get; set; }

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    public bool HasExistingCatalog(Guid catalogId)
    {
      // False until RefreshCatalogs has filled the list.
      return ExistingCatalogs != null && ExistingCatalogs.FirstOrDefault(ci => ci.Id == catalogId) != null;
    }

    public bool HasUsableCatalog(Guid catalogId)
    {
      return UsableCatalogs != null && UsableCatalogs.FirstOrDefault(ci => ci.Id == catalogId) != null;
    }

    public void LoadPartCatalog(IDataContainer<CatalogStorage> catalog)
    {
      // close existing catalog if it's open
      if (CurrentCatalog != null)
      {
        CurrentCatalog.Dispose();
        CurrentCatalog = null;
      }

      // Open runs before GetCatalogInfo, which reads the current info from the opened storage.
      CurrentCatalog = catalog;
      CurrentCatalog.Open();
      CurrentPartCatalogInfo = CurrentCatalog.Storage.GetCatalogInfo();
    }

    public void LoadPartCatalog(Guid catalogId)
    {
      // Asking for the loaded id does nothing; with nothing loaded, the current id is Guid.Empty.
      if (catalogId == CurrentPartCatalogId)
      {
        return;
      }

      // Throws ArgumentNullException if RefreshCatalogs has never run, because UsableCatalogs is
      // still null.
      var catalogInfo = UsableCatalogs.FirstOrDefault(ci => ci.Id == catalogId);
      if (catalogInfo == null)
      {
        throw new InvalidOperationException("The id does not belong to an existing catalog.");
      }

      var catalog = CatalogFactory.GetCatalog(catalogInfo, StorageEngine.SqlCe);
      LoadPartCatalog(catalog);
    }

    public void RefreshCatalogs()
    {
      var catalogItems = _catalogEnumerator.EnumerateItems();
      if (CatalogFilter != null)
      {
        // The filter sees each CatalogInfo key, and the result is rebuilt as a dictionary keyed
        // the same way.
        catalogItems = catalogItems.Where(item => CatalogFilter(item.Key)).ToDictionary(item => item.Key, item => item.Value);
      }

      var existingCatalogs = new List<CatalogInfo>();
      var usableCatalogs = new List<CatalogInfo>();

      foreach (var catalogItem in catalogItems)
      {
        existingCatalogs.Add(catalogItem.Key);

        // Only catalogs at the storage's current version are usable, while every listed one counts
        // as existing.
        if (catalogItem.Value.ProjectVersion == SqlCeCatalogStorage.CurrentVersion)
        {
          usableCatalogs.Add(catalogItem.Key);
        }
      }

      // The loaded catalog stays in both lists even when it is filtered out or at another version,
      // so lookups by its id still succeed.
      if (CurrentPartCatalogInfo != null)
      {
        if (!usableCatalogs.Contains(CurrentPartCatalogInfo))
        {
          usableCatalogs.Add(CurrentPartCatalogInfo);
        }

        if (!existingCatalogs.Contains(CurrentPartCatalogInfo))
        {
          existingCatalogs.Add(CurrentPartCatalogInfo);
        }
      }

      // Both lists are sorted by Name with culture-aware comparison and then swapped in whole.
      existingCatalogs.Sort((a, b) => a.Name.CompareTo(b.Name));
      usableCatalogs.Sort((a, b) => a.Name.CompareTo(b.Name));

      ExistingCatalogs = existingCatalogs;
      UsableCatalogs = usableCatalogs;
    }

    public void UnloadCurrentCatalog()
    {
      if (CurrentCatalog != null)
        CurrentCatalog.Dispose();

      // CurrentPartCatalogId then reads Guid.Empty, so any id can be loaded again.
      CurrentPartCatalogInfo = null;
    }

    protected virtual void Dispose(bool disposing)
    {
      if (disposing && CurrentCatalog != null)
      {
        CurrentCatalog.Dispose();
        CurrentCatalog = null;
      }
    }
  }
}
