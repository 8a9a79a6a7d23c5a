/*
 * A catalog category tied to one part type, with the data type of its values. Save and Delete
 * first check that the key and both of its names are present, then ask ICatalogStorage whether the
 * category exists. Save adds it only when it is absent and the part type exists, and Delete
 * removes it only when it is present, so repeating either call with the same key changes nothing.
 */
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class CatalogAttribute
    {
        public CatalogAttribute(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType)
        {
            CatalogAttributeKey = catalogAttributeKey;
            AttributeDataType = attributeDataType;
        }

        public CatalogAttributeKey CatalogAttributeKey { get; set; }


        public AttributeDataType AttributeDataType { get; set; }

        public void Save(ICatalogStorage partCatalogStorage)
        {
            // Checks run in order: null key, empty part type, empty category name.
            if (CatalogAttributeKey == null)
                throw new System.InvalidOperationException("The category key is null.");
            if (string.IsNullOrEmpty(CatalogAttributeKey.PartTypeName))
                throw new System.InvalidOperationException("The part type is empty.");
            if (string.IsNullOrEmpty(CatalogAttributeKey.CategoryName))
                throw new System.InvalidOperationException("The category name is empty.");

            // Save refuses a category whose part type is not in the catalog; Delete does not make
            // this check.
            bool hasPartType = partCatalogStorage.DoesPartTypeExist(CatalogAttributeKey.PartTypeName);
            if (!hasPartType)
                throw new System.InvalidOperationException("The part type does not exist in the part catalog.");

            bool hasCategory = partCatalogStorage.DoesCategoryExist(CatalogAttributeKey);
            // An existing category is left as it is, so a changed AttributeDataType is not
            // written.
            if (!hasCategory)
                partCatalogStorage.Add(this);
        }

        public void Delete(ICatalogStorage partCatalogStorage)
        {
            if (CatalogAttributeKey == null)
                throw new System.InvalidOperationException("The category key is null.");
            if (string.IsNullOrEmpty(CatalogAttributeKey.PartTypeName))
                throw new System.InvalidOperationException("The part type is empty.");
            if (string.IsNullOrEmpty(CatalogAttributeKey.CategoryName))
                throw new System.InvalidOperationException("The category name is empty.");

            bool hasCategory = partCatalogStorage.DoesCategoryExist(CatalogAttributeKey);
            if (hasCategory)
                partCatalogStorage.Delete(this);
        }
    }
}
