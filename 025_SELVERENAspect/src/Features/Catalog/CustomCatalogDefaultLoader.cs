/*
 * Fills a catalog storage with a starter set: five feature types, each with its own symbol
 * settings, one string attribute named "Description" per type, and seven features, each given a
 * description value. Every feature type is stored only after its symbol settings have been added
 * and their key copied onto it. Attributes are keyed by the pair of "Description" and the feature
 * type's name. Each attribute value links an attribute key to a feature's key, so the feature is
 * created before its value. The private helpers add a value after making sure its category exists.
 */
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Symbology;
using GeometryType = ESRI.ArcGIS.Mobile.Geometries.GeometryType;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// This is the default loader that creates all of the categories, attributes, attribute values, parts, 
    /// geometry types, attribute value to part matches, category to part matches, and default symbols.
    /// The part library only ships with this data at the moment. If you are using Aspect to build other part libraries, you should
    /// build your own default catalog loading script.
    /// </summary>
    public class CustomCatalogDefaultLoader
    {
        /// <summary>
        /// The only state the loader holds; every created object is handed to it.
        /// </summary>
        private readonly ICatalogStorage _catalogStorage;

        /// <summary>
        /// Construct the CustomCatalogDefaultLoader with a catalog storage object.
        /// </summary>
        /// <param name="catalogStorage"></param>
        public CustomCatalogDefaultLoader(ICatalogStorage catalogStorage)
        {
            // No null check, so a null storage fails only at the first Add inside LoadData.
            _catalogStorage = catalogStorage;
        }


        /// <summary>
        /// Generates a list of sample categories, attributes, and categories to get started.  
        /// Note that symbols are using "hardcoded" indexes. This will need to come from the symbol library
        /// if a symbol library is used instead.
        /// </summary>
        public void LoadData()
        {
            // Categories:
            var buildingCatalogFeatureType =
                new CatalogFeatureType("Building Outlines", GeometryType.Polygon,ReservedGuids.HandheldPartsCatalog) { BrowserCategory1 = "Description" };
            // The settings are added before their Key is read on the next line, so the feature
            // type stored after that refers to this settings record.
            var symbolSettings3 = new SymbolSettings { Fill = string.Empty, BorderColor = "#FF6633", BorderThickness = 2, IconIndex = 70 };
            _catalogStorage.Add(symbolSettings3);
            // The feature type refers to its symbol only through this key, not the settings
            // object.
            buildingCatalogFeatureType.SymbolSettingsKey = symbolSettings3.Key;
            // Stored last, once its symbol key is set.
            _catalogStorage.Add(buildingCatalogFeatureType);

            // Second polygon type, built in the same settings-then-type order as the first.
            var landscapingCatalogFeatureType =
                new CatalogFeatureType("Landscaping Areas", GeometryType.Polygon, ReservedGuids.HandheldPartsCatalog) { BrowserCategory1 = "Description" };
            // Each feature type gets its own settings record, so symbols can be changed per type.
            var symbolSettings2 = new SymbolSettings { Fill = string.Empty, BorderColor = "#99FF66", BorderThickness = 2, IconIndex = 71 };
            _catalogStorage.Add(symbolSettings2);
            landscapingCatalogFeatureType.SymbolSettingsKey = symbolSettings2.Key; 
            _catalogStorage.Add(landscapingCatalogFeatureType);

            // The only point type in the set.
            var pointCatalogFeatureType =
                new CatalogFeatureType("Points", GeometryType.Point, ReservedGuids.HandheldPartsCatalog) { BrowserCategory1 = "Description" };
            // Unlike the two types above, this one also sets a fill colour.
            var pointSymbolSettings = new SymbolSettings { Fill = "#0CA700", BorderColor = "#001D50", BorderThickness = 1, IconIndex = 50 };
            _catalogStorage.Add(pointSymbolSettings);
            pointCatalogFeatureType.SymbolSettingsKey = pointSymbolSettings.Key; 
            _catalogStorage.Add(pointCatalogFeatureType);

            // The only polyline type.
            var lineCatalogFeatureType =
                new CatalogFeatureType("Lines", GeometryType.Polyline, ReservedGuids.HandheldPartsCatalog) { BrowserCategory1 = "Description" };
            var lineSymbolSettings = new SymbolSettings { Fill = "#FF0000", BorderColor = "#FF0000", BorderThickness = 2, IconIndex = 63 };
            _catalogStorage.Add(lineSymbolSettings);
            lineCatalogFeatureType.SymbolSettingsKey = lineSymbolSettings.Key; 
            _catalogStorage.Add(lineCatalogFeatureType);

            // A third type with polygon geometry, so geometry alone does not identify a type.
            var polyonCatalogFeatureType =
                new CatalogFeatureType("Polygons", GeometryType.Polygon, ReservedGuids.HandheldPartsCatalog) { BrowserCategory1 = "Description" };
            var polygonSymbolSettings = new SymbolSettings { Fill = "#7EB4EA", BorderColor = "#FFFFFF", BorderThickness = 1, IconIndex = 10 };
            _catalogStorage.Add(polygonSymbolSettings);
            polyonCatalogFeatureType.SymbolSettingsKey = polygonSymbolSettings.Key; 
            _catalogStorage.Add(polyonCatalogFeatureType);

            // Attributes... only one for now per catalog
            var catalogAttribute1 = new CatalogAttribute(new CatalogAttributeKey("Description", buildingCatalogFeatureType.Name), Features.Attributes.AttributeDataType.String);
            // The key pairs "Description" with the feature type's name, the same name each type
            // sets as BrowserCategory1, so each type gets its own attribute.
            _catalogStorage.Add(catalogAttribute1);

            // Same attribute name, but keyed to the landscaping type's name, so it is a different
            // key from the one above.
            var catalogAttribute2 = new CatalogAttribute(new CatalogAttributeKey("Description", landscapingCatalogFeatureType.Name), Features.Attributes.AttributeDataType.String);
            _catalogStorage.Add(catalogAttribute2);

            var catalogAttribute3 = new CatalogAttribute(new CatalogAttributeKey("Description", pointCatalogFeatureType.Name), Features.Attributes.AttributeDataType.String);
            _catalogStorage.Add(catalogAttribute3);

            var catalogAttribute4 = new CatalogAttribute(new CatalogAttributeKey("Description", lineCatalogFeatureType.Name), Features.Attributes.AttributeDataType.String);
            _catalogStorage.Add(catalogAttribute4);

            var catalogAttribute5 = new CatalogAttribute(new CatalogAttributeKey("Description", polyonCatalogFeatureType.Name), Features.Attributes.AttributeDataType.String);
            _catalogStorage.Add(catalogAttribute5);

            // Parts:
            var catalogFeature1 = new CatalogFeature(buildingCatalogFeatureType,Key.Empty);
            // Every feature is created with Key.Empty as its second argument.
            _catalogStorage.Add(catalogFeature1);

            // Category value
            var catalogAttributeValue1 = new CatalogAttributeValue(catalogAttribute1.CatalogAttributeKey, catalogFeature1.Key,"Home");
            // Links the feature's key to the building attribute's key with the value "Home"; the
            // feature must exist first so its key is available.
            _catalogStorage.Add(catalogAttributeValue1);

            // The second of three building features; all three share the first attribute's key and
            // differ only in their value.
            var catalogFeature2 = new CatalogFeature(buildingCatalogFeatureType,Key.Empty);
            _catalogStorage.Add(catalogFeature2);

            var catalogAttributeValue2 = new CatalogAttributeValue(catalogAttribute1.CatalogAttributeKey, catalogFeature2.Key, "Shed");
            _catalogStorage.Add(catalogAttributeValue2);

            // Third building feature, given the value "Outline".
            var catalogFeature3 = new CatalogFeature(buildingCatalogFeatureType,Key.Empty);
            _catalogStorage.Add(catalogFeature3);

            var catalogAttributeValue3 = new CatalogAttributeValue(catalogAttribute1.CatalogAttributeKey, catalogFeature3.Key, "Outline");
            _catalogStorage.Add(catalogAttributeValue3);

            // The only landscaping feature; its value goes under the landscaping attribute's key.
            var catalogFeature4 = new CatalogFeature(landscapingCatalogFeatureType,Key.Empty);
            _catalogStorage.Add(catalogFeature4);

            var catalogAttributeValue4 = new CatalogAttributeValue(catalogAttribute2.CatalogAttributeKey, catalogFeature4.Key,"Flower Bed");
            _catalogStorage.Add(catalogAttributeValue4);

            // Each remaining type gets exactly one feature, paired with the attribute created for
            // that type.
            var catalogFeature5 = new CatalogFeature(pointCatalogFeatureType,Key.Empty);
            _catalogStorage.Add(catalogFeature5);

            var catalogAttributeValue5 = new CatalogAttributeValue(catalogAttribute3.CatalogAttributeKey, catalogFeature5.Key,"Green Point");
            _catalogStorage.Add(catalogAttributeValue5);

            // Single line feature, described under the line type's attribute.
            var catalogFeature6 = new CatalogFeature(lineCatalogFeatureType,Key.Empty);
            _catalogStorage.Add(catalogFeature6);

            var catalogAttributeValue6 = new CatalogAttributeValue(catalogAttribute4.CatalogAttributeKey, catalogFeature6.Key,"Red Line");
            _catalogStorage.Add(catalogAttributeValue6);

            // Single feature of the "Polygons" type, using the fifth attribute's key.
            var catalogFeature7 = new CatalogFeature(polyonCatalogFeatureType,Key.Empty);
            _catalogStorage.Add(catalogFeature7);

            var catalogAttributeValue7 = new CatalogAttributeValue(catalogAttribute5.CatalogAttributeKey, catalogFeature7.Key,"Filled polygon");
            _catalogStorage.Add(catalogAttributeValue7);
        }

        #region Helper functions

        /// <summary>
        /// Adds a category value after making sure the category exists, so a caller need not create
        /// the category first.
        /// </summary>
        private void AddCategoryValue(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType, Key partKey, string value)
        {

            // Must run before the value is added, so the category the value points to is already
            // stored.
            VerifyCategory(catalogAttributeKey, attributeDataType);

            var item = new CatalogAttributeValue(catalogAttributeKey, partKey, value);
            _catalogStorage.Add(item);
        }

        /// <summary>
        /// Creates the category only when storage reports it missing, so repeated calls with a key
        /// storage already knows add nothing.
        /// </summary>
        private void VerifyCategory(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType)
        {
            var exists = _catalogStorage.DoesCategoryExist(catalogAttributeKey);
            if (!exists)
            {
                // New categories get the data type passed in; an existing category is left with
                // the type it already has.
                var item = new CatalogAttribute(catalogAttributeKey, attributeDataType);

                _catalogStorage.Add(item);
            }
        }

        #endregion
    }
}
