/*
 * Maps a CatalogAttribute to and from a three-column row: category name, part type name, and the
 * data type stored as a 16-bit integer. Fill writes the columns and GetCategory reads them back
 * using the same ordinals, so these constants must match the column order of the table.
 */
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeCategoryConverter
    {
        const int CategoryNameOrdinal = 0;
        const int PartTypeNameOrdinal = 1;
        const int DataTypeOrdinal = 2;

        public void Fill(SqlCeUpdatableRecord updatableRecord, CatalogAttribute catalogAttribute)
        {
            updatableRecord.SetString(CategoryNameOrdinal, catalogAttribute.CatalogAttributeKey.CategoryName);
            updatableRecord.SetString(PartTypeNameOrdinal, catalogAttribute.CatalogAttributeKey.PartTypeName);
            // Stores the numeric enum value narrowed to short; GetCategory widens it back to int.
            updatableRecord.SetInt16(DataTypeOrdinal, (short)catalogAttribute.AttributeDataType);
        }

        public CatalogAttribute GetCategory(SqlCeDataReader dataReader)
        {
            string categoryName = dataReader.GetString(CategoryNameOrdinal);
            string partTypeName = dataReader.GetString(PartTypeNameOrdinal);
            // Enum.ToObject does not check the number, so a stored value with no named member
            // still becomes an AttributeDataType.
            var dataType = (AttributeDataType)System.Enum.ToObject(typeof(AttributeDataType), (int)dataReader.GetInt16(DataTypeOrdinal));
            
            var categoryKey = new CatalogAttributeKey(categoryName, partTypeName);
            var catalogAttribute = new CatalogAttribute(categoryKey, dataType);
            return catalogAttribute;
        }
    }
}
