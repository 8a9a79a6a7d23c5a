using System;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Describes an instance that can retrieve parts catalogs.
    /// </summary>
    public interface ICatalogManager
    {
        /// <summary>
        /// Gets a wrapper around the currently loaded part catalog.
        /// </summary>
        IDataContainer<CatalogStorage> CurrentCatalog { get; }

        /// <summary>
        /// Gets the id of the currently loaded part catalog.
        /// </summary>
        Guid CurrentPartCatalogId { get; }

        /// <summary>
        /// Gets a <see cref="JS.Aspect.Features.Catalog.CatalogInfo"/>  describing the currently loaded part catalog.
        /// </summary>
        CatalogInfo CurrentPartCatalogInfo { get; }

        /// <summary>
        /// Loads the part catalog with the specified id.
        /// </summary>
        /// <param name="catalogId">The unique identifier for the catalog to load.</param>
        void LoadPartCatalog(Guid catalogId);

        /// <summary>
        /// Determines whether a catalog exists with the specified id.
        /// </summary>
        /// <param name="catalogId">The unique identifier for some part catalog.</param>
        bool HasExistingCatalog(Guid catalogId);

        /// <summary>
        /// Determines whether some usable part catalog exists with the specified id.
        /// </summary>
        /// <param name="catalogId">The unique identifier for some part catalog.</param>
        bool HasUsableCatalog(Guid catalogId);
    }
}
