namespace SELVEREN.Aspect.Features.Catalog
{
    using System.Linq;

    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features.Attributes;
    using SELVEREN.Aspect.Projects;

    /// <summary>
    /// provides functionality to convert <see cref="CatalogFeatureType"/>, <see cref="CatalogAttribute"/> or <see cref="CatalogAttributeValue"/> instances to permanat objecte derived from IPart or DataTag.
    /// </summary>
    public class CatalogScrubber
    {
        private readonly CatalogManager _catalogManager;
        readonly IProjectStorage _projectStorage;

        /// <summary>
        /// Initializes a new instance of the <see cref="CatalogScrubber"/> class.
        /// </summary>
        /// <param name="projectStorage"><see cref="IProjectStorage"/> object to use for Project-level objects</param>
        /// <param name="catalogManager"><see cref="CatalogManager"/> to use for catalog-related objects</param>
        public CatalogScrubber(IProjectStorage projectStorage, CatalogManager catalogManager)
        {
            _projectStorage = projectStorage;
            _catalogManager = catalogManager;
        }

        /// <summary>
        /// Get <see cref="FeatureAttribute"/>s based on the user-supplied <see cref="InFieldAttribute"/>s (from the input fields designer) and updates it based on the current value of the fields on the <see cref="FieldCollection" /> entity.
        /// </summary>
        /// <param name="additionalInfoFields">The additional info fields</param>
        /// <returns>An <see cref="IList{T}"/> of <see cref="FeatureAttribute"/>s </returns>
        public System.Collections.Generic.IList<FeatureAttribute> GetDataTags(System.Collections.Generic.IList<InFieldAttribute> additionalInfoFields)
        {
            var fAttribues = new System.Collections.Generic.List<FeatureAttribute>();

            if (additionalInfoFields != null)
            {
                // Fields for which the factory returns null are dropped, so the result can be
                // shorter than the input.
                foreach (var tag in additionalInfoFields.Select(field => DataTagFactory.CreateDataTag(field.AttributeDataType, field.FieldName, field.FieldType)).Where(tag => tag != null))
                {
                    // Key.Empty marks a tag that is not yet linked to a saved part.
                    tag.PartKey = Key.Empty;
                    fAttribues.Add(tag);
                }
            }

            return fAttribues;
        }

        /// <summary>
        /// Unlike the list overload, this can return null and leaves PartKey unset.
        /// </summary>
        public FeatureAttribute GetDataTag(InFieldAttribute inFieldAttribute)
        {
            return DataTagFactory.CreateDataTag(inFieldAttribute.AttributeDataType, inFieldAttribute.FieldName, inFieldAttribute.FieldType);
        }

        /// <summary>
        /// Get all <see cref="CategoryDataTag{DT     }"/>s based on the user-supplied <see cref="CatalogAttributeValue"/>s from a <see cref="CatalogFeatureType" /> and updates it based on th current value of the user supplied catalog values.
        /// </summary>
        /// <param name="categoryValues">An <see cref="IList{T}"/> of user-supplied <see cref="CatalogAttributeValue"/>s.</param>
        /// <returns>An <see cref="IList{T}"/> of <see cref="FeatureAttribute"/>s </returns>
        public System.Collections.Generic.IList<FeatureAttribute> GetDataTags(System.Collections.Generic.IList<CatalogAttributeValue> categoryValues)
        {
            var fAttributes = new System.Collections.Generic.List<FeatureAttribute>();

            if (categoryValues != null)
            {
                foreach (var atrVal in categoryValues)
                {
                    // Null entries and values whose category is no longer in the current catalog
                    // are skipped silently.
                    if (atrVal == null) continue;

                    var cAttribute = _catalogManager.CurrentCatalog.Storage.GetCategory(atrVal.CatalogAttributeKey);
                    if (cAttribute == null) continue;

                    var tag = DataTagFactory.CreateDataTag(cAttribute.AttributeDataType, atrVal.CatalogAttributeKey.CategoryName, AttributeType.Category);
                    if (tag == null) continue;
                    // AttributeType is set again after creation, and the tag is stamped with an
                    // empty part key.
                    tag.AttributeType = AttributeType.Category;
                    tag.PartKey = Key.Empty;
                    // Data types for which CreateDataTag returns null are skipped above.
                    tag.SetValue(atrVal.Value, false);

                    fAttributes.Add(tag);
                }
            }

            return fAttributes;
        }

        /// <summary>
        /// Creates a new project part of the specified type.
        /// </summary>
        /// <param name="catalogFeatureType">The <see cref="CatalogFeatureType"/> to create the part for.</param>
        /// <returns>An <see cref="IPart"/> </returns>
        public SpatialFeature GetProjectPart(CatalogFeatureType catalogFeatureType)
        {
            var partType = GetProjectPartType(catalogFeatureType);
            // The new part has an empty key and no geometry, so it has not been saved yet.
            var part = new SpatialFeature(partType, Key.Empty, null);
            return part;
        }

        /// <summary>
        /// Coverts a <see cref="CatalogFeatureType"/> to a <see cref="SpatialFeatureType"/>.
        /// </summary>
        /// <param name="featureType">The <see cref="CatalogFeatureType"/> to convert.</param>
        public SpatialFeatureType GetProjectPartType(CatalogFeatureType featureType)
        {
            // An existing project layer with the same name and catalog id is reused.
            var projType = _projectStorage.GetFeatureLayer(new LayerKey(featureType.Name, featureType.CatalogId));
            // Otherwise a new type is built and marked IsNew, so a later step can tell it is not
            // stored yet.
            var type = projType ?? new SpatialFeatureType(featureType.Name, featureType.GeometryType, featureType.CatalogId) { IsNew = true };
            return type;
        }
    }
}
