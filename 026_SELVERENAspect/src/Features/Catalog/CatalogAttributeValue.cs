/*
 * Holds one catalog attribute value for a part and saves or deletes it through catalog storage.
 * Save adds or modifies depending on whether a value for that part and attribute key already
 * exists.
 */
namespace SELVEREN.Aspect.Features.Catalog {
    using System;
    using DataStorage;


    public class CatalogAttributeValue {
        public CatalogAttributeValue(CatalogAttributeKey catalogAttributeKey, Key partKey, string value) {
            CatalogAttributeKey = catalogAttributeKey;
            PartKey = partKey;
            Value = value;
        }

        public CatalogAttributeKey CatalogAttributeKey { get; set; }

        public Key PartKey { get; set; }

        public string Value { get; set; }

        /// <summary>
        /// Cheap null and empty checks run before any storage lookup. The part type must exist
        /// before the category is checked, and each failed check throws InvalidOperationException.
        /// </summary>
        public void Save(ICatalogStorage partCatalogStorage) {
            if(PartKey == null) {
                throw new InvalidOperationException("The part key is null.");
            }
            if(CatalogAttributeKey == null) {
                throw new InvalidOperationException("The category is null.");
            }
            if(String.IsNullOrEmpty(CatalogAttributeKey.PartTypeName)) {
                throw new InvalidOperationException("The part type is empty.");
            }
            if(String.IsNullOrEmpty(CatalogAttributeKey.CategoryName)) {
                throw new InvalidOperationException("The category name is empty.");
            }
            if(!partCatalogStorage.DoesPartTypeExist(CatalogAttributeKey.PartTypeName)) {
                throw new InvalidOperationException("The part type does not exist in the catalog.");
            }
            if(!partCatalogStorage.DoesCategoryExist(CatalogAttributeKey)) {
                throw new InvalidOperationException("The category does not exist in the catalog");
            }

            // Existence is keyed on PartKey and CatalogAttributeKey only, so saving twice modifies
            // the stored value rather than adding a duplicate.
            if(partCatalogStorage.DoesCategoryValueExist(PartKey, CatalogAttributeKey)) {
                partCatalogStorage.Modify(this);
            } else {
                partCatalogStorage.Add(this);
            }
        }

        /// <summary>
        /// Does nothing when no value is stored for the key pair; unlike Save, it runs no
        /// validation.
        /// </summary>
        public void Delete(ICatalogStorage partCatalogStorage) {
            if(partCatalogStorage.DoesCategoryValueExist(PartKey, CatalogAttributeKey)) {
                partCatalogStorage.Delete(this);
            }
        }
    }
}
