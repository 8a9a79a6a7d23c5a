/*
 * Converts catalog attribute values to and from SQL Server Compact rows with five columns:
 * category name, part type name, part id, part client id and value. Fill writes a value into an
 * updatable record before insert or update, and GetCategoryValue rebuilds the value and its two
 * keys from a reader row. Both methods rely on the same ordinals, so the table or query must keep
 * its columns in exactly this order.
 */
using System.Data.SqlServerCe;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeCategoryValueConverter
    {
        /// <summary>
        /// Column positions shared by Fill and GetCategoryValue; changing one breaks both reading
        /// and writing.
        /// </summary>
        private const int CategoryNameOrdinal = 0;
        private const int PartTypeNameOrdinal = 1;
        private const int PartIdOrdinal = 2;
        private const int PartClientIdOrdinal = 3;
        private const int ValueOrdinal = 4;

        /// <summary>
        /// Splits the attribute key into its category and part type names and the part key into its
        /// integer id and client Guid.
        /// </summary>
        public void Fill(SqlCeUpdatableRecord updatableRecord, CatalogAttributeValue catalogAttributeValue)
        {
            updatableRecord.SetString(CategoryNameOrdinal, catalogAttributeValue.CatalogAttributeKey.CategoryName);
            updatableRecord.SetString(PartTypeNameOrdinal, catalogAttributeValue.CatalogAttributeKey.PartTypeName);
            updatableRecord.SetInt32(PartIdOrdinal, catalogAttributeValue.PartKey.Id);
            updatableRecord.SetGuid(PartClientIdOrdinal, catalogAttributeValue.PartKey.ClientId);
            updatableRecord.SetString(ValueOrdinal, catalogAttributeValue.Value);
        }

        /// <summary>
        /// Reads the columns in ordinal order and builds the category key, the part key and then
        /// the value that holds them.
        /// </summary>
        public CatalogAttributeValue GetCategoryValue(SqlCeDataReader dataReader)
        {
            var categoryName = dataReader.GetString(CategoryNameOrdinal);
            var partTypeName = dataReader.GetString(PartTypeNameOrdinal);
            var partId = dataReader.GetInt32(PartIdOrdinal);
            var partClientId = dataReader.GetGuid(PartClientIdOrdinal);
            var categoryValue = dataReader.GetString(ValueOrdinal);

            var categoryKey = new CatalogAttributeKey(categoryName, partTypeName);
            var partKey = new Key(partId, partClientId);
            var catalogValue = new CatalogAttributeValue(categoryKey, partKey, categoryValue);
            return catalogValue;
        }
    }
}
