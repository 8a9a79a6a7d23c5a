/*
 * Fills a catalog storage with default parts read from a CSV resource embedded in the running
 * assembly. LoadData opens that resource, wraps it in a reader and passes it to CatalogCsvImporter
 * together with the storage supplied at construction. The private helpers add one attribute value
 * for a part, first creating the attribute definition when storage does not yet know its key.
 */
using System.IO;
using System.Reflection;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog.Csv;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class MasterCatalogDefaultLoader
    {
        private readonly ICatalogStorage _catalogStorage;

        public MasterCatalogDefaultLoader(ICatalogStorage catalogStorage)
        {
            _catalogStorage = catalogStorage;
        }

        public void LoadData()
        {
            var assembly = Assembly.GetExecutingAssembly();
            using (var resourceStream = assembly.GetManifestResourceStream("SELVEREN.Aspect.Resources.Parts.csv"))
            {
                // GetManifestResourceStream yields null when no resource has that name. In that
                // case the method returns and storage is left unchanged instead of throwing.
                if (resourceStream == null)
                {
                    return;
                }
                using (var streamReader = new StreamReader(resourceStream))
                {
                    var catalogCsvImporter = new CatalogCsvImporter(_catalogStorage, false);
                    catalogCsvImporter.ImportCatalogFromCsv(streamReader);
                }
            }
        }

        private void AddCategoryValue(CatalogAttributeKey catalogAttributeKey,
                                      AttributeDataType attributeDataType,
                                      DataStorage.Key partKey, string value)
        {
            // The attribute definition has to exist before a value that refers to its key is
            // added.
            VerifyCategory(catalogAttributeKey, attributeDataType);

            var part = new CatalogAttributeValue(
                catalogAttributeKey, partKey, value);
            _catalogStorage.Add(part);
        }

        private void VerifyCategory(CatalogAttributeKey catalogAttributeKey,
                                    AttributeDataType attributeDataType)
        {
            // The definition is created only once, so repeated values for the same key add values
            // but never duplicate definitions.
            if (!_catalogStorage.DoesCategoryExist(catalogAttributeKey))
            {
                var category = new CatalogAttribute(catalogAttributeKey, attributeDataType);
                _catalogStorage.Add(category);
            }
        }
    }
}
