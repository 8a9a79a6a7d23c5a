/*
 * Fills an ICatalogStorage with a fixed starter catalog: five feature types, each with its own
 * symbol settings, a string "Description" attribute for each type, and seven sample features that
 * each get one description value. LoadData writes everything in dependency order. Symbol settings
 * are added before the feature type that points at them. Feature types come before the attributes
 * keyed by their names, and each feature comes before the value that carries its key. The two
 * private helpers wrap the attribute-then-value pattern, so a value is written only once its
 * attribute exists in storage.
 */
namespace SELVEREN.Aspect.Features.Catalog
{
    using ESRI.ArcGIS.Mobile.Geometries;
    using Attributes;
    using DataStorage;
    using Symbology;

    /// <summary>
    /// CustomerCatalogDefaultLoader is responsible for loading the Parts Catalog with the
    /// default data.  There are 5 parts - line, point, polygon, building, landscaping
    /// and 1 category - description
    /// </summary>
    public class CustomCatalogDefaultLoader
    {
        /// <summary>
        /// Receives every write. It is kept as given, and LoadData only adds to it; it never reads
        /// or clears what is already there.
        /// </summary>
        private readonly ICatalogStorage _catalogStorage;

        /// <summary>
        /// Instantiates the CustomCatalogDefalutLoader.
        /// </summary>
        /// <param name="catalogStorage">The ICatalogStorage that will be used to store the default data.</param>
        public CustomCatalogDefaultLoader(ICatalogStorage catalogStorage)
        {
            _catalogStorage = catalogStorage;
        }

        /// <summary>
        /// Loads the data to the existing CatalogStorage.
        /// </summary>
        public void LoadData()
        {
            // building outlines
            var buildingCatalogFeature = new CatalogFeatureType("Building Outlines", GeometryType.Polygon, ReservedGuids.HandheldPartsCatalog)
            {
                BrowserCategory1 = "Description"
            };
            // Fill is empty here, while the point and polygon types use hex strings. An empty
            // string is shorter than the six hex digits ColorHelper.GetColorFromHexString
            // requires, so that method returns Color.Empty for it. A value such as "#FF6633"
            // splits into red 0xFF = 255, green 0x66 = 102 and blue 0x33 = 51.
            var symbolSettings1 = new SymbolSettings
                                      {
                                          Fill = string.Empty, 
                                          BorderColor = "#FF6633", 
                                          BorderThickness = 2, 
                                          IconIndex = 70
                                      };
            _catalogStorage.Add(symbolSettings1);
            // The settings key is read only after the settings have been passed to Add, and it is
            // set before the feature type is added. This way the feature type goes into storage
            // already linked to its symbol; swapping these steps would store it without that link.
            buildingCatalogFeature.SymbolSettingsKey = symbolSettings1.Key;
            _catalogStorage.Add(buildingCatalogFeature);

            // landscaping areas
            var landscapingCatalogFeature = new CatalogFeatureType("Landscaping Areas", GeometryType.Polygon, ReservedGuids.HandheldPartsCatalog)
            {
                BrowserCategory1 = "Description"
            };
            // Landscaping has the same polygon geometry and border thickness as buildings. It
            // differs only in border colour and icon, so the two types are told apart by their
            // symbol alone.
            var symbolSettings2 = new SymbolSettings
                                      {
                                          Fill = string.Empty,
                                          BorderColor = "#99FF66",
                                          BorderThickness = 2,
                                          IconIndex = 71
                                      };
            _catalogStorage.Add(symbolSettings2);
            landscapingCatalogFeature.SymbolSettingsKey = symbolSettings2.Key;
            _catalogStorage.Add(landscapingCatalogFeature);

            // points
            var pointsCatalogFeature = new CatalogFeatureType("Points", GeometryType.Point, ReservedGuids.HandheldPartsCatalog)
            {
                BrowserCategory1 = "Description"
            };
            var symbolSettings3 = new SymbolSettings
                                      {
                                          Fill = "#0CA700", 
                                          BorderColor = "#001D50",
                                          BorderThickness = 1, 
                                          IconIndex = 50
                                      };
            _catalogStorage.Add(symbolSettings3);
            pointsCatalogFeature.SymbolSettingsKey = symbolSettings3.Key;
            _catalogStorage.Add(pointsCatalogFeature);

            // lines
            var linesCatalogFeature = new CatalogFeatureType("Lines", GeometryType.Polyline, ReservedGuids.HandheldPartsCatalog)
            {
                BrowserCategory1 = "Description"
            };
            var symbolSettings4 = new SymbolSettings
                                      {
                                          Fill = "#FF0000", 
                                          BorderColor = "#FF0000", 
                                          BorderThickness = 2, 
                                          IconIndex = 63
                                      };
            _catalogStorage.Add(symbolSettings4);
            linesCatalogFeature.SymbolSettingsKey = symbolSettings4.Key;
            _catalogStorage.Add(linesCatalogFeature);

            // polygons
            var polygonsCatalogFeature = new CatalogFeatureType("Polygons", GeometryType.Polygon, ReservedGuids.HandheldPartsCatalog)
            {
                BrowserCategory1 = "Description"
            };
            var symbolSettings5 = new SymbolSettings
                                      {
                                          Fill = "#7EB4EA", 
                                          BorderColor = "#FFFFFF", 
                                          BorderThickness = 1, 
                                          IconIndex = 10
                                      };
            _catalogStorage.Add(symbolSettings5);
            polygonsCatalogFeature.SymbolSettingsKey = symbolSettings5.Key;
            _catalogStorage.Add(polygonsCatalogFeature);

            // Attributes to be created
            // 1. description
            var descriptionAttribute1 = new CatalogAttribute(
                new CatalogAttributeKey("Description", buildingCatalogFeature.Name),
                AttributeDataType.String);
            // Each attribute key pairs the category name "Description" with the owning feature
            // type's Name, for example ("Description", "Building Outlines"). The five attributes
            // therefore stay distinct even though they share one category name.
            _catalogStorage.Add(descriptionAttribute1);

            var descriptionAttribute2 = new CatalogAttribute(
                new CatalogAttributeKey("Description", landscapingCatalogFeature.Name),
                AttributeDataType.String);
            _catalogStorage.Add(descriptionAttribute2);

            var descriptionAttribute3 = new CatalogAttribute(
                new CatalogAttributeKey("Description", pointsCatalogFeature.Name),
                AttributeDataType.String);
            _catalogStorage.Add(descriptionAttribute3);

            var descriptionAttribute4 = new CatalogAttribute(
                new CatalogAttributeKey("Description", linesCatalogFeature.Name),
                AttributeDataType.String);
            _catalogStorage.Add(descriptionAttribute4);

            var descriptionAttribute5 = new CatalogAttribute(
                new CatalogAttributeKey("Description", polygonsCatalogFeature.Name),
                AttributeDataType.String);
            _catalogStorage.Add(descriptionAttribute5);

            // Attribute values to be created
            var building1 = new CatalogFeature(buildingCatalogFeature, Key.Empty);
            // The value below reads building1.Key only after the feature has been passed to Add,
            // so it uses whatever key the feature carries once stored, not the Key.Empty it was
            // built with.
            _catalogStorage.Add(building1);
            var av1 = new CatalogAttributeValue(descriptionAttribute1.CatalogAttributeKey, building1.Key, "Home");
            _catalogStorage.Add(av1);            

            // All three building features share descriptionAttribute1's key and differ only in
            // their value text, so one attribute holds values for several features of the same
            // type.
            var building2 = new CatalogFeature(buildingCatalogFeature, Key.Empty);
            _catalogStorage.Add(building2);
            var av2 = new CatalogAttributeValue(descriptionAttribute1.CatalogAttributeKey, building2.Key, "Shed");
            _catalogStorage.Add(av2);            

            var building3 = new CatalogFeature(buildingCatalogFeature, Key.Empty);
            _catalogStorage.Add(building3);
            var av3 = new CatalogAttributeValue(descriptionAttribute1.CatalogAttributeKey, building3.Key, "Outline");
            _catalogStorage.Add(av3);            

            // Each of the other four feature types gets exactly one sample feature, which brings
            // the total to seven features and seven values.
            var landuser1 = new CatalogFeature(landscapingCatalogFeature, Key.Empty);
            _catalogStorage.Add(landuser1);
            var av5 = new CatalogAttributeValue(descriptionAttribute2.CatalogAttributeKey, landuser1.Key, "Flower Bed");
            _catalogStorage.Add(av5);            

            var point1 = new CatalogFeature(pointsCatalogFeature, Key.Empty);
            _catalogStorage.Add(point1);
            var av7 = new CatalogAttributeValue(descriptionAttribute3.CatalogAttributeKey, point1.Key, "Green Point");
            _catalogStorage.Add(av7);

            var line1 = new CatalogFeature(linesCatalogFeature, Key.Empty);
            _catalogStorage.Add(line1);
            var av9 = new CatalogAttributeValue(descriptionAttribute4.CatalogAttributeKey, line1.Key, "Red Line");
            _catalogStorage.Add(av9);            

            var polygon1 = new CatalogFeature(polygonsCatalogFeature, Key.Empty);
            _catalogStorage.Add(polygon1);
            var av11 = new CatalogAttributeValue(descriptionAttribute5.CatalogAttributeKey, polygon1.Key, "Filled polygon");
            _catalogStorage.Add(av11);            
        }

        #region Private Methods
        /// <summary>
        /// Writes one attribute value after making sure its attribute exists, so a caller does not
        /// have to add the CatalogAttribute first. The data type argument is used only when the
        /// attribute has to be created.
        /// </summary>
        private void AddCategoryValue(
            CatalogAttributeKey catalogAttributeKey, 
            AttributeDataType attributeDataType, 
            Key partKey, string value)
        {
            VerifyCategory(catalogAttributeKey, attributeDataType);

            var categoryValue = new CatalogAttributeValue(catalogAttributeKey, partKey, value);
            _catalogStorage.Add(categoryValue);
        }

        private void VerifyCategory(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType)
        {
            // The storage decides whether the attribute exists from the key alone. If it is
            // already present, nothing is added, and the stored attribute keeps its own data type
            // even if attributeDataType differs.
            var doesCategoryExist = _catalogStorage.DoesCategoryExist(catalogAttributeKey);

            if (!doesCategoryExist)
            {
                var categoryDetails = new CatalogAttribute(
                    catalogAttributeKey,
                    attributeDataType);
                _catalogStorage.Add(categoryDetails);
            }
        }
        #endregion
    }
}
