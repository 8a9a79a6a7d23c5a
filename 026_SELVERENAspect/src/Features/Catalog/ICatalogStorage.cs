using SELVEREN.Common.Data.SqlCe;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.DataStorage;
using System.Collections.Generic;
using System;
namespace SELVEREN.Aspect.Features.Catalog
{
	/// <summary>
	/// Represents an interface to catalog storage
	/// </summary>
	public interface ICatalogStorage
	{
		/// <summary>
		/// Gets or sets a value whether or not to defer updating
		/// the last update timestamp.
		/// </summary>
		bool DeferTimeStamp { get; set; }

		#region Modify
		/// <summary>
		/// Modifies the catalog metadata
		/// </summary>
		/// <param name="catalogInfo">the catalog metadata to modify</param>
		void Update(CatalogInfo catalogInfo);

		/// <summary>
		/// Modifies the category value for the specified part & catalog attribute key
		/// </summary>
		/// <param name="catalogAttributeValue">the catalog attribute value</param>
		void Modify(CatalogAttributeValue catalogAttributeValue);

		/// <summary>
		/// Modifies the symbol settings
		/// </summary>
		/// <param name="symbolSettings">the symbol settings</param>
		void Modify(SymbolSettings symbolSettings);

		/// <summary>
		/// Modifies the part type with new metadata
		/// </summary>
		/// <param name="catalogFeatureType">part type to modify</param>
		void Modify(CatalogFeatureType catalogFeatureType);
		#endregion Modify

		#region Add
		/// <summary>
		/// Adds a new part type to the storage
		/// </summary>
		/// <param name="featureType">the feature type to add</param>
		void Add(CatalogFeatureType featureType);

		/// <summary>
		/// Adds a new part to the storage
		/// </summary>
		/// <param name="part">the part to add</param>
		void Add(CatalogFeature part);

		/// <summary>
		/// Adds a new infield attribute type to the storage for a specified part type
		/// </summary>
		/// <param name="fieldAttribute">the infield attribute type to add</param>
		void Add(InFieldAttribute fieldAttribute);

		/// <summary>
		/// Adds the specified category to the database for the specified part type
		/// </summary>
		/// <param name="catalogAttribute">the category to add to the database</param>
		void Add(CatalogAttribute catalogAttribute);

		/// <summary>
		/// Adds a new catalog attribute value to the storage
		/// </summary>
		/// <param name="catalogAttributeValue">the catalog attribute value to add</param>
		void Add(CatalogAttributeValue catalogAttributeValue);

		/// <summary>
		/// Adds a new symbol settings to the storage
		/// </summary>
		/// <param name="symbolSettings">the symbol settings to add</param>
		void Add(SymbolSettings symbolSettings);

		#endregion Add

		#region Delete
		/// <summary>
		/// Deletes the part type from the storage
		/// </summary>
		/// <param name="featureType">the part type to delete</param>
		void Delete(CatalogFeatureType featureType);

		/// <summary>
		/// Deletes the part from the storage
		/// </summary>
		/// <param name="part">the part to delete</param>
		void Delete(CatalogFeature part);

		/// <summary>
		/// Deletes the infield attribute type from the storage
		/// </summary>
		/// <param name="inFieldAttribute">the infield attribute type to delete</param>
		void Delete(InFieldAttribute inFieldAttribute);

		/// <summary>
		/// Deletes the category and all of its category values for a part type
		/// </summary>
		/// <param name="catalogAttribute">the catalog category to delete</param>
		void Delete(CatalogAttribute catalogAttribute);

		/// <summary>
		/// Deletes the catalog attribute value from the storage
		/// </summary>
		/// <param name="catalogAttributeValue">the catalog attribute value to delete</param>
		void Delete(CatalogAttributeValue catalogAttributeValue);

		/// <summary>
		/// Deletes the symbol setting from the storage
		/// </summary>
		/// <param name="symbolSettings">the symbol setting to delete</param>
		void Delete(SymbolSettings symbolSettings);

		#endregion Delete

		#region Retrieve
		/// <summary>
		/// Gets the catalog metadata.
		/// </summary>
		/// <returns>the catalog metadata</returns>
		CatalogInfo GetCatalogInfo();

		/// <summary>
		/// Gets the muticontainer ID of the catalog
		/// </summary>
		/// <returns>the catalog ID</returns>
		Guid GetCatalogId();

		/// <summary>
		/// Gets a listing of all the part types in the database
		/// </summary>
		/// <returns>the list of part types</returns>
		IList<CatalogFeatureType> GetListOfPartTypes();

		/// <summary>
		/// Gets the part type in the database
		/// </summary>
		/// <param name="partTypeName">name of the part type</param>
		/// <returns>the part type; or null if the part type does not exist</returns>
		CatalogFeatureType GetPartType(string partTypeName);

		/// <summary>
		/// Gets the part in the database
		/// </summary>
		/// <param name="partKey">key of the part</param>
		/// <returns>the part; or null if not found</returns>
		CatalogFeature GetPart(Key partKey);

		/// <summary>
		/// Gets the category list for the specified part type.
		/// </summary>
		/// <param name="partTypeName">the part type to retrieve categories for.</param>
		/// <returns>the list of categories</returns>
		IList<CatalogAttribute> GetCategories(string partTypeName);

		/// <summary>
		/// Gets the catalog attribute with the specified catalog attribute key.
		/// </summary>
		/// <param name="catalogAttributeKey">the catalog attribute key</param>
		/// <returns>the catalog attribute; or null if the atribute does not exist</returns>
		CatalogAttribute GetCategory(CatalogAttributeKey catalogAttributeKey);

		/// <summary>
		/// Gets a list of all the catalog attribute values for the specified part.
		/// </summary>
		/// <param name="partKey">the part to search for catalog attributes on</param>
		/// <returns>the list of category values for the part</returns>
		IList<CatalogAttributeValue> GetCategoryValues(Key partKey);

		/// <summary>
		/// Gets the category value for the specified feature & category
		/// </summary>
		/// <param name="partKey">the part key</param>
		/// <param name="catalogAttributeKey">the category to get the value for</param>
		/// <returns>the category value</returns>
		CatalogAttributeValue GetCategoryValue(Key partKey, CatalogAttributeKey catalogAttributeKey);

		/// <summary>
		/// Gets all of the available category values for a specified category.
		/// 
		/// Values from existing parts & previous user entries are included in the search
		/// </summary>
		/// <param name="catalogAttributeKey">the catalog attribute to get the values for</param>
		/// <returns>available catalog attribute values</returns>
		IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey);

		/// <summary>
		/// Gets all of the available category values for a specified category filtered by the
		/// part keys provided.
		/// 
		/// Values from existing parts & previous user entries are included in the search
		/// </summary>
		/// <param name="catalogAttributeKey">the catalog attribute to get the values for</param>
		/// <param name="partKeys">the parts to use as a base point for narrowing the available list</param>
		/// <returns>available catalog attribute values</returns>
		IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey, IList<Key> partKeys);

		/// <summary>
		/// Gets a listing of all the keys of parts that match a specified category & category value
		/// </summary>
		/// <param name="catalogAttributeKey">the category to search on</param>
		/// <param name="value">the category value to search on</param>
		/// <returns>listing of part keys</returns>
		IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value);

		/// <summary>
		/// Gets a listing of all the keys of parts that match a specified category & category value
		/// and are also part of the specified parts list.  Parts outside of the parts specified are
		/// omitted from the search.
		/// </summary>
		/// <param name="catalogAttributeKey">the category to search on</param>
		/// <param name="value">the category value to search on</param>
		/// <param name="partKeys">the keys of the parts to use as a base point for narrowing the list down further</param>
		/// <returns>listing of part keys</returns>
		IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value, IList<Key> partKeys);

		/// <summary>
		/// Gets a listing of all parts of the specified part type in the database
		/// </summary>
		/// <returns>listing of parts in the database</returns>
		IList<Key> GetListOfParts(string partTypeName);

		/// <summary>
		/// Checks the database to determine whether the specified category exists in the database.
		/// </summary>
		/// <param name="catalogAttribute">the catalog attribute to search for</param>
		/// <returns>true if the category exists; otherwise false</returns>
		bool DoesCategoryExist(CatalogAttributeKey catalogAttribute);

		/// <summary>
		/// Checks to determine whether the specified category value exists in the database
		/// for the specified part
		/// </summary>
		/// <param name="partKey">the part key</param>
		/// <param name="catalogAttributeKey">the catalog atribute</param>
		/// <returns>true if the category value exists in the database; otherwise, false.</returns>
		bool DoesCategoryValueExist(Key partKey, CatalogAttributeKey catalogAttributeKey);

		/// <summary>
		/// Checks whether a part type with the specified name exists in the database
		/// </summary>
		/// <param name="partTypeName">the name of the part type to search for</param>
		/// <returns>true if the part type exists; otherwise false</returns>
		bool DoesPartTypeExist(string partTypeName);

		/// <summary>
		/// Checks whether an infield attribute type with the specified name exists in the database for the specified part type
		/// </summary>
		/// <param name="partTypeName">name of the part type to search for</param>
		/// <param name="additionalInfoFieldName">name of the infield attribute field</param>
		/// <returns>true if the infield attribute type exists; otherwise false</returns>
		bool DoesAdditionalInfoFieldExist(string partTypeName, string additionalInfoFieldName);

		/// <summary>
		/// Gets a list of the selectable values
		/// </summary>
		/// <param name="partTypeName">the part type that the selectable values are associated to</param>
		/// <param name="fieldName">the name of the infield attribtue that the selectable values are associated to</param>
		/// <returns>a listing of the selectable values</returns>
		IList<string> GetSelectableValues(string partTypeName, string fieldName);

		/// <summary>
		/// Gets the symbol setting for the specified key
		/// </summary>
		/// <param name="symbolSettingsKey">symbol setting key</param>
		/// <returns>the symbol settings</returns>
		SymbolSettings GetSymbolSettings(Key symbolSettingsKey);

		/// <summary>
		/// Gets a listing of infield attributes for a given featuretype
		/// </summary>
		/// <param name="partTypeName">the name of the part type</param>
		/// <returns>a list of infield attributes</returns>
		IList<InFieldAttribute> GetAdditionalInfoFields(string partTypeName);

		/// <summary>
		/// Gets the last update time stamp of the catalog.
		/// </summary>
		/// <returns>the last udpate time stamp</returns>
		DateTime? GetLastUpdateTimeStamp();
		#endregion Retrieve

		/// <summary>
		/// Removes a list of values from the selectable values list
		/// </summary>
		/// <param name="partTypeName">the part type that the selectable values are associated to</param>
		/// <param name="fieldName">the name of the infield attribtue that the selectable values are associated to</param>
		void RemoveSelectableValues(string partTypeName, string fieldName);

		/// <summary>
		/// Sets a list of values to the selectable values list
		/// </summary>
		/// <param name="partTypeName">the part type that the selectable values are associated to</param>
		/// <param name="fieldName">the name of the infield attribtue that the selectable values are associated to</param>
		/// <param name="values">the selectable values</param>
		void SetSelectableValues(string partTypeName, string fieldName, IList<string> values);

		/// <summary>
		/// Gets a listing of the filterable categories that have not already been filtered by the specified part keys.
		/// </summary>
		/// <param name="partTypeName">the part type to get the categories from</param>
		/// <param name="partKeys">a listing of keys that have already been chosen for category filtering</param>
		/// <param name="categoriesToExclude">a listing of the categories that should also be excluded from the result set</param>
		/// <returns>the remaining category keys</returns>
		IList<CatalogAttributeKey> GetRemainingCategories(string partTypeName, IList<Key> partKeys, IList<CatalogAttributeKey> categoriesToExclude);
	}
}
