using System;
using System.Data.SqlServerCe;
using System.Linq;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    /// <summary>
    /// Converter between <see cref="CatalogAttribute"/> and <see cref="SqlCeUpdatableRecord"/>.
    /// </summary>
    public class SqlCeCategoryConverter
    {
        /// <summary>
        /// Column positions in the category table; Fill and GetCategory must use the same order.
        /// </summary>
        private const int CategoryNameOrdinal = 0;
        private const int PartTypeNameOrdinal = 1;
        private const int DataTypeOrdinal = 2;

        /// <summary>
        /// Fills the specified updatable record.
        /// </summary>
        /// <param name="updatableRecord">The updatable record.</param>
        /// <param name="catalogAttribute">The catalog attribute.</param>
        public void Fill(SqlCeUpdatableRecord updatableRecord, CatalogAttribute catalogAttribute) 
        {
            updatableRecord.SetString(CategoryNameOrdinal, catalogAttribute.CatalogAttributeKey.CategoryName);
            updatableRecord.SetString(PartTypeNameOrdinal, catalogAttribute.CatalogAttributeKey.PartTypeName);
            // The data type enum is stored as a short and read back with GetInt16 in GetCategory.
            updatableRecord.SetInt16(DataTypeOrdinal, (short)catalogAttribute.AttributeDataType);
        }

        /// <summary>
        /// Gets the category from the specified data reader.
        /// </summary>
        /// <param name="dataReader">The data reader.</param>
        /// <returns></returns>
        public CatalogAttribute GetCategory(SqlCeDataReader dataReader)
        {
            var categoryName = dataReader.GetString(CategoryNameOrdinal);
            var partTypeName = dataReader.GetString(PartTypeNameOrdinal);
            // Enum.ToObject accepts any short, so an unknown stored number still yields an
            // AttributeDataType value.
            var dataType = (AttributeDataType)Enum.ToObject(typeof(AttributeDataType), dataReader.GetInt16(DataTypeOrdinal));

            var catalogCategory = new CatalogAttributeKey(categoryName, partTypeName);
            var catalogAttribute = new CatalogAttribute(catalogCategory, dataType);
            return catalogAttribute;
        }
    }
}
