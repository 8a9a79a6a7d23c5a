namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    using System.Data.SqlServerCe;
    using Features.Catalog;

    /// <summary>
    /// The SqlCeCategoryValueConverter is used by the SqlConnection
    /// to convert the SqlCeUpdatableRecord representing the CategoryValue
    /// into a CategoryValue object.
    /// </summary>
    public class SqlCeCategoryValueConverter
    {
        // In the result set: CategoryName, PartTypeName, PartID, PartClientID, Value
        private const int CategoryNameOrdinal = 0;
        /// <summary>
        /// These ordinals must match the column order of the CategoryValue table or query; Fill and
        /// GetCategoryValue both depend on it.
        /// </summary>
        private const int PartTypeNameOrdinal = 1;
        private const int PartIdOrdinal = 2;
        private const int PartClientIdOrdinal = 3;
        private const int ValueOrdinal = 4;

        /// <summary>
        /// Fills the SqlCeUpdatableRecord with the specified CategoryValue.
        /// </summary>
        /// <param name="updatableRecord"></param>
        /// <param name="catalogAttributeValue">The category value.</param>
        public void Fill(SqlCeUpdatableRecord updatableRecord, CatalogAttributeValue catalogAttributeValue)
        {
            updatableRecord.SetString(CategoryNameOrdinal, catalogAttributeValue.CatalogAttributeKey.CategoryName);
            updatableRecord.SetString(PartTypeNameOrdinal, catalogAttributeValue.CatalogAttributeKey.PartTypeName);
            // The part key is split into its integer Id and client Guid, and GetCategoryValue
            // joins them back into a Key.
            updatableRecord.SetInt32(PartIdOrdinal, catalogAttributeValue.PartKey.Id);
            updatableRecord.SetGuid(PartClientIdOrdinal, catalogAttributeValue.PartKey.ClientId);
            updatableRecord.SetString(ValueOrdinal, catalogAttributeValue.Value);
        }

        /// <summary>
        /// Converts the CategoryValue within the SqlCeDataReader to the proper CategoryValue object.
        /// </summary>
        /// <param name="dataReader">The dataReader to get the updatable record from.</param>
        /// <returns>A CategoryValue.</returns>
        public CatalogAttributeValue GetCategoryValue(SqlCeDataReader dataReader)
        {
            var categoryName = dataReader.GetString(CategoryNameOrdinal);
            var partTypeName = dataReader.GetString(PartTypeNameOrdinal);
            var partId = dataReader.GetInt32(PartIdOrdinal);
            var partClientId = dataReader.GetGuid(PartClientIdOrdinal);
            // GetString throws on a database null, so every column read here must hold a value.
            var value = dataReader.GetString(ValueOrdinal);

            var key = new CatalogAttributeKey(categoryName, partTypeName);
            var partKey = new Key(partId, partClientId);
            var categoryValue = new CatalogAttributeValue(key, partKey, value);
            return categoryValue;
        }
    }
}
