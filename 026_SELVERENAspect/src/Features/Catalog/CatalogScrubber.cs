namespace SELVEREN.Aspect.Features.Catalog {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features.Attributes;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Logging;

    /// <summary>
    /// A utility class that provides methods for retrieving and converting
    /// FeatureAttribute objects with local project context
    /// </summary>
    public class CatalogScrubber {
        private readonly CatalogManager _catalogManager;
        private readonly IProjectStorage _projectStorage;

        /// <summary>
        /// Initializes a new instance of the <see cref="CatalogScrubber" /> class.
        /// </summary>
        /// <param name="projectStorage">The project storage.</param>
        /// <param name="catalogManager">The catalog manager.</param>
        public CatalogScrubber(IProjectStorage projectStorage, CatalogManager catalogManager) {
            _projectStorage = projectStorage;
            _catalogManager = catalogManager;
        }

        /// <summary>
        /// Gets the part data tags.
        /// </summary>
        /// <param name="additionalInfoFields">The additional info fields.</param>
        /// <returns>System.Collections.Generic.IList{FeatureAttribute}.</returns>
        public IList<FeatureAttribute> GetDataTags(IList<InFieldAttribute> additionalInfoFields) {
            var dataTags = new List<FeatureAttribute>();

            if (additionalInfoFields != null) {
                // Fields for which the factory returns null are skipped rather than added.
                foreach (FeatureAttribute tag in additionalInfoFields.Select(field => DataTagFactory.CreateDataTag(field.AttributeDataType, field.FieldName, field.FieldType)).Where(tag => tag != null)) {
                    // Tags from additional info fields are not tied to a part yet, so their key is
                    // Key.Empty.
                    tag.PartKey = Key.Empty;
                    dataTags.Add(tag);
                }
            }

            return dataTags;
        }

        /// <summary>
        /// Converts an InFieldAttribute to a FeatureAttribute.
        /// </summary>
        /// <param name="inFieldAttribute">The InFieldAttribute.</param>
        /// <returns>The FeatureAttribute object.</returns>
        public FeatureAttribute GetDataTag(InFieldAttribute inFieldAttribute) {
            // Unlike the list overload, the result may be null and PartKey is left as the factory
            // set it.
            return DataTagFactory.CreateDataTag(inFieldAttribute.AttributeDataType, inFieldAttribute.FieldName, inFieldAttribute.FieldType);
        }

        /// <summary>
        /// Gets the part category.
        /// </summary>
        /// <param name="categoryValues">The category values.</param>
        /// <returns>System.Collections.Generic.IList{FeatureAttribute}.</returns>
        public IList<FeatureAttribute> GetDataTags(IList<CatalogAttributeValue> categoryValues) {
            var categories = new List<FeatureAttribute>();

            if (categoryValues != null) {
                foreach (CatalogAttributeValue categoryValue in categoryValues) {
                    // Null entries and values whose category is missing from the current catalog
                    // are dropped silently.
                    if (categoryValue == null) {
                        continue;
                    }

                    CatalogAttribute catalogAttribute = _catalogManager.CurrentCatalog.Storage.GetCategory(categoryValue.CatalogAttributeKey);

                    if (catalogAttribute != null) {
                        // The attribute type is passed to the factory and set again afterwards, so
                        // the result is always Category.
                        FeatureAttribute localAttribute = DataTagFactory.CreateDataTag(catalogAttribute.AttributeDataType, categoryValue.CatalogAttributeKey.CategoryName, AttributeType.Category);
                        if (localAttribute == null) {
                            continue;
                        }
                        localAttribute.AttributeType = AttributeType.Category;
                        localAttribute.PartKey = Key.Empty;
                        // The second argument is false, passed the same way for every catalog
                        // value.
                        localAttribute.SetValue(categoryValue.Value, false);
                        categories.Add(localAttribute);
                    }
                }
            }

            return categories;
        }

        /// <summary>
        /// Gets the project part.
        /// </summary>
        /// <param name="catalogFeatureType">Type of the catalog feature.</param>
        /// <returns>SpatialFeature.</returns>
        public SpatialFeature GetProjectPart(CatalogFeatureType catalogFeatureType) {
            SpatialFeatureType partType = GetProjectPartType(catalogFeatureType);
            // The new feature has an empty key and no geometry; both are filled later.
            var part = new SpatialFeature(partType, Key.Empty, null);

            return part;
        }

        /// <summary>
        /// Gets the type of the project part.
        /// </summary>
        /// <param name="featureType">Type of the feature.</param>
        /// <returns>SpatialFeatureType.</returns>
        public SpatialFeatureType GetProjectPartType(CatalogFeatureType featureType) {
            // The project layer is looked up by name and catalog id together.
            var localPartType = _projectStorage.GetFeatureLayer(new LayerKey(featureType.Name, featureType.CatalogId));
            SpatialFeatureType partType = localPartType;

            if(partType == null) {
                // When the project has no such layer, a new type is built from the catalog
                // definition and flagged IsNew so it can be created.
                partType = new SpatialFeatureType(featureType.Name, featureType.GeometryType, featureType.CatalogId) {
                    IsNew = true
                };
            }

            return partType;
        }
    }
}
