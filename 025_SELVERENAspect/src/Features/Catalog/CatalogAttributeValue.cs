/*
 * Holds one part's value for a catalog attribute and saves it through an ICatalogStorage. Save
 * checks the object's own keys, then asks the storage whether the part type, the category and an
 * existing value are present, and updates or inserts to match. Delete removes the stored value
 * only when the storage reports that it exists.
 */
using System;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogAttributeValue
    {
        #region Constructors and Destructors

        public CatalogAttributeValue(CatalogAttributeKey catalogAttributeKey, Key partKey, string value)
        {
            CatalogAttributeKey = catalogAttributeKey;
            PartKey = partKey;
            Value = value;
        }
        #endregion Constructors and Destructors

        #region Public Properties

        public CatalogAttributeKey CatalogAttributeKey { get; set; }

        public Key PartKey { get; set; }

        public string Value { get; set; }

        #endregion Public Properties

        /// <summary>
        /// The checks run in a fixed order and stop at the first failure with
        /// InvalidOperationException: a missing key, an empty part type or category name, then a
        /// part type or category the storage does not know. Only when every check passes does it
        /// write. A value already stored for this PartKey and CatalogAttributeKey is modified;
        /// otherwise a new one is added.
        /// </summary>
        public void Save(ICatalogStorage partCatalogStorage)
        {
            if (PartKey == null)
            {
                throw new InvalidOperationException("The part key is null.");
            }
            if (CatalogAttributeKey == null)
            {
                throw new InvalidOperationException("The category is null.");
            }

            if (string.IsNullOrEmpty(CatalogAttributeKey.PartTypeName))
            {
                throw new InvalidOperationException("The part type is empty.");
            }

            if (string.IsNullOrEmpty(CatalogAttributeKey.CategoryName))
            {
                throw new InvalidOperationException("The category name is empty.");
            }

            if (!partCatalogStorage.DoesPartTypeExist(CatalogAttributeKey.PartTypeName))
            {
                throw new InvalidOperationException("The part type does not exist in the catalog.");
            }

            var doesCategoryExist = partCatalogStorage.DoesCategoryExist(CatalogAttributeKey);
            if(!doesCategoryExist)
            {
                throw new InvalidOperationException("The category does not exist in the catalog");
            }
            
            var categoryValueExists = partCatalogStorage.DoesCategoryValueExist(PartKey, CatalogAttributeKey);
            if (categoryValueExists)
            {
                partCatalogStorage.Modify(this);
            }
            else
            {
                partCatalogStorage.Add(this);
            }
        }

        /// <summary>
        /// No validation runs here; if the storage has no value for this part and key, nothing
        /// happens.
        /// </summary>
        public void Delete(ICatalogStorage partCatalogStorage)
        {
            var categoryValueExists = partCatalogStorage.DoesCategoryValueExist(PartKey, CatalogAttributeKey);
            if (categoryValueExists)
            {
                partCatalogStorage.Delete(this);
            }
        }
    }
}
