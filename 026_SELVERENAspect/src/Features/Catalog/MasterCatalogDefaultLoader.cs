/*
 * Writes catalog category values into an ICatalogStorage and creates the category definition first
 * when the storage doesn't have one for that key.
 */
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class MasterCatalogDefaultLoader
    {
        private readonly ICatalogStorage _catalogStorage;

        public MasterCatalogDefaultLoader(ICatalogStorage catalogStorage)
        {
            _catalogStorage = catalogStorage;
        }

        private void AddCategoryValue(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType,
                                      SELVEREN.Aspect.DataStorage.Key partKey, string value)
        {
            // The category must exist before a value is stored under it. The data type is used
            // only when the category is created here; an existing category keeps its own type.
            VerifyCategory(catalogAttributeKey, attributeDataType);

            var t = new CatalogAttributeValue(catalogAttributeKey, partKey, value);
            _catalogStorage.Add(t);
        }

        private void VerifyCategory(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType)
        {
            if (!_catalogStorage.DoesCategoryExist(catalogAttributeKey))
            {
                var attribute = new CatalogAttribute(catalogAttributeKey, attributeDataType);
                _catalogStorage.Add(attribute);
            }
        }
    }
}
