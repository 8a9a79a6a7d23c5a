using System;
using SELVEREN.Common.Data.SqlCe;
using System.Data.SqlServerCe;
using SELVEREN.Common.Data;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
	/// <summary>
	/// Represents the contract for managing the parts catalog
	/// </summary>
	public interface ICatalogManager
	{
		/// <summary>
		/// Loads the part catalog with the specified catalog ID
		/// </summary>
		/// <param name="catalogId">the catalog ID</param>
		void LoadPartCatalog(Guid catalogId);

		/// <summary>
		/// Indicates whether the part catalog with the specified ID
		/// exists in the file structure
		/// </summary>
		/// <param name="catalogId">the catalog id</param>
		/// <returns>true if the catalog exists; otherwise, false</returns>
		bool HasExistingCatalog(Guid catalogId);

		/// <summary>
		/// Indicates whether the part catalog with the specified ID
		/// exists within a list of known catalogs
		/// </summary>
		/// <param name="catalogId">the catalog id</param>
		/// <returns>true if it exists in the known list of catalogs; otherwise false</returns>
		bool HasUsableCatalog(Guid catalogId);

		/// <summary>
		/// Gets the catalog metadata for the currently loaded part catalog
		/// </summary>
		CatalogInfo CurrentPartCatalogInfo { get; }

		/// <summary>
		/// Gets the catalog id for the currently loaded part catalog
		/// </summary>
		Guid CurrentPartCatalogId { get; }

		/// <summary>
		/// Gets the storage which the catalog is connected to
		/// </summary>
		IDataContainer<CatalogStorage> CurrentCatalog { get; }
	}
}
