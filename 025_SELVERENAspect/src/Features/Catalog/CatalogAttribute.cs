using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    /// <summary>
    /// Represents a catalog attribute.
    /// </summary>
    public class CatalogAttribute
    {
        #region Constructors (1)

        /// <summary>
        /// Initializes a new instance of the <see cref="CatalogAttribute"/> class.
        /// </summary>
        /// <param name="catalogAttributeKey">The catalog category key.</param>
        /// <param name="attributeDataType">The data type of the catalog attribute.</param>
        public CatalogAttribute(CatalogAttributeKey catalogAttributeKey, AttributeDataType attributeDataType)
        {
            CatalogAttributeKey = catalogAttributeKey;
            AttributeDataType = attributeDataType;
        }

        #endregion Constructors

        #region Properties (2)

        /// <summary>
        /// Gets or sets the catalog category key.
        /// </summary>
        /// <value>The <see cref="CatalogAttributeKey"/> that describes this catalog attribute.</value>
        public CatalogAttributeKey CatalogAttributeKey { get; set; }

        /// <summary>
        /// The data type of the category.
        /// </summary>
        /// <value>
        /// The <see cref="AttributeDataType"/> of the catalog attribute.
        /// </value>
        public AttributeDataType AttributeDataType { get; set; }

        #endregion Properties

        #region Methods (2)

        /// <summary>
        /// Deletes the catalog attribute from the specified catalog store. If the attribute
        /// does not exist in the catalog nothing happens.
        /// </summary>
        /// <param name="partCatalogStorage">The part catalog storage.</param>
        public void Delete(ICatalogStorage partCatalogStorage)
        {
            // The key and both of its names are required, since storage looks the attribute up by
            // part type and category name.
            if (CatalogAttributeKey == null)
            {
                throw new System.InvalidOperationException("The category key is null.");
            }
            if (string.IsNullOrEmpty(CatalogAttributeKey.PartTypeName))
            {
                throw new System.InvalidOperationException("The part type is empty.");
            }
            if (string.IsNullOrEmpty(CatalogAttributeKey.CategoryName))
            {
                throw new System.InvalidOperationException("The category name is empty.");
            }
            var categoryExists = partCatalogStorage.DoesCategoryExist(CatalogAttributeKey);

            // Deleting an attribute that is not in the catalog is a no-op rather than an error.
            if (categoryExists)
            {
                partCatalogStorage.Delete(this);
            }
        }

        /// <summary>
        /// Saves the specified category.
        /// </summary>
        /// <param name="partCatalogStorage">The part catalog storage.</param>
        public void Save(ICatalogStorage partCatalogStorage)
        {
            if (CatalogAttributeKey == null)
            {
                throw new System.InvalidOperationException("The category key is null.");
            }
            if (string.IsNullOrEmpty(CatalogAttributeKey.PartTypeName))
            {
                throw new System.InvalidOperationException("The part type is empty.");
            }
            if (string.IsNullOrEmpty(CatalogAttributeKey.CategoryName))
            {
                throw new System.InvalidOperationException("The category name is empty.");
            }
            // A category may only be added under a part type the catalog already holds.
            var partTypeExists = partCatalogStorage.DoesPartTypeExist(CatalogAttributeKey.PartTypeName);
            if (!partTypeExists)
            {
                throw new System.InvalidOperationException("The part type does not exist in the part catalog.");
            }
            var categoryExists = partCatalogStorage.DoesCategoryExist(CatalogAttributeKey);

            // Saving an existing category adds nothing and does not update its data type.
            if (!categoryExists)
            {
                partCatalogStorage.Add(this);
            }
        }

        #endregion Methods
    }
}
