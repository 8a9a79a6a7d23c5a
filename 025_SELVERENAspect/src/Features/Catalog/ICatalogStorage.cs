/*
 * Declares the read and write operations on a parts catalog: part types, parts, in-field
 * attributes, categories with their values, symbol settings, selectable value lists and the
 * catalog's own info. Part types are looked up by name, parts by Key and categories by
 * CatalogAttributeKey. Several queries also take a list of part keys, and GetMatchingParts returns
 * a list of that same type, so the result of one query can be passed straight into the next.
 */
using System;
using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Features.Catalog
{
    public interface ICatalogStorage
    {
        bool DeferTimeStamp { get; set; }

        void Add(CatalogFeatureType featureType);

        void Add(CatalogFeature part);

        void Add(InFieldAttribute fieldAttribute);

        void Add(CatalogAttribute catalogAttribute);

        void Add(CatalogAttributeValue catalogAttributeValue);

        void Add(SymbolSettings symbolSettings);

        void Delete(CatalogFeatureType featureType);

        void Delete(CatalogFeature part);

        void Delete(InFieldAttribute inFieldAttribute);

        void Delete(CatalogAttribute catalogAttribute);

        void Delete(CatalogAttributeValue catalogAttributeValue);

        void Delete(SymbolSettings symbolSettings);

        bool DoesAdditionalInfoFieldExist(string partTypeName, string additionalInfoFieldName);

        bool DoesCategoryExist(CatalogAttributeKey catalogAttribute);

        bool DoesCategoryValueExist(Key partKey, CatalogAttributeKey catalogAttributeKey);

        bool DoesPartTypeExist(string partTypeName);

        IList<InFieldAttribute> GetAdditionalInfoFields(string partTypeName);

        IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey);

        /// <summary>
        /// This is the same query as above with a list of part keys added, for example the keys
        /// that GetMatchingParts returns.
        /// </summary>
        IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey, IList<Key> partKeys);

        Guid GetCatalogId();

        CatalogInfo GetCatalogInfo();

        IList<CatalogAttribute> GetCategories(string partTypeName);

        CatalogAttribute GetCategory(CatalogAttributeKey catalogAttributeKey);

        CatalogAttributeValue GetCategoryValue(Key partKey, CatalogAttributeKey catalogAttributeKey);

        IList<CatalogAttributeValue> GetCategoryValues(Key partKey);

        /// <summary>
        /// The return type is a nullable DateTime, so callers must handle the case where no time
        /// stamp is given.
        /// </summary>
        DateTime? GetLastUpdateTimeStamp();

        IList<CatalogFeatureType> GetListOfPartTypes();

        IList<Key> GetListOfParts(string partTypeName);

        IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value);

        /// <summary>
        /// This overload takes the same key list as the value queries, so it can narrow a set of
        /// parts found by an earlier call.
        /// </summary>
        IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value, IList<Key> partKeys);

        CatalogFeature GetPart(Key partKey);

        CatalogFeatureType GetPartType(string partTypeName);

        /// <summary>
        /// Takes a part type, a set of part keys and the categories to leave out, and returns
        /// category keys.
        /// </summary>
        IList<CatalogAttributeKey> GetRemainingCategories(string partTypeName, IList<Key> partKeys,
            IList<CatalogAttributeKey> categoriesToExclude);

        IList<string> GetSelectableValues(string partTypeName, string fieldName);

        SymbolSettings GetSymbolSettings(Key symbolSettingsKey);

        void Modify(CatalogFeatureType catalogFeatureType);

        void Modify(CatalogAttributeValue catalogAttributeValue);

        void Modify(SymbolSettings symbolSettings);

        /// <summary>
        /// Selectable values are addressed by the pair of part type name and field name, the same
        /// pair that GetSelectableValues and SetSelectableValues take.
        /// </summary>
        void RemoveSelectableValues(string partTypeName, string fieldName);

        void SetSelectableValues(string partTypeName, string fieldName, IList<string> values);

        void Update(CatalogInfo catalogInfo);
    }
}
