/*
 * Maps each AttributeDataType to the name of the table that holds its values and to the name of
 * that table's primary key constraint. The two lookups share the same switch layout, so a type
 * added to one should be added to the other to keep the names paired. For example, Double gives
 * DoubleDataTags and PK_DoubleDataTags.
 */
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeAttributeTableMapper
    {
        #region Table Definitions

        /// <summary>
        /// Table names returned by GetInheritedTableName; each pairs with the PK_ constant of the
        /// same stem below.
        /// </summary>
        private const string BinaryDataTagTableName = "BinaryDataTags";
        private const string DateTimeDataTagTableName = "DateTimeDataTags";
        private const string DoubleDataTagTableName = "DoubleDataTags";
        private const string ImageDataTagTableName = "ImageDataTags";
        private const string IntDataTagTableName = "IntegerDataTags";
        private const string StringDataTagTableName = "StringDataTags";

        private const string BinaryDataTagPrimaryKey = "PK_BinaryDataTags";
        private const string DateTimeDataTagPrimaryKey = "PK_DateTimeDataTags";
        private const string DoubleDataTagPrimaryKey = "PK_DoubleDataTags";
        private const string ImageDataTagPrimaryKey = "PK_ImageDataTags";
        private const string IntDataTagPrimaryKey = "PK_IntegerDataTags";
        private const string StringDataTagPrimaryKey = "PK_StringDataTags";

        #endregion

        /// <summary>
        /// Returns the table for the given type. Geometry goes to the binary table, and all four
        /// image formats (Jpg, Bmp, Gif, Png) share the single image table. Any type not listed
        /// returns string.Empty rather than throwing, so callers must check for an empty result.
        /// </summary>
        public string GetInheritedTableName(AttributeDataType attributeDataType)
        {
            switch (attributeDataType)
            {
                case (AttributeDataType.DateTime):
                    return DateTimeDataTagTableName;
                case (AttributeDataType.Double):
                    return DoubleDataTagTableName;
                case (AttributeDataType.Geometry):
                    return BinaryDataTagTableName;
                case(AttributeDataType.JpgImage):
                case(AttributeDataType.BmpImage):
                case(AttributeDataType.GifImage):
                case(AttributeDataType.PngImage):
                    return ImageDataTagTableName;
                case (AttributeDataType.Int):
                    return IntDataTagTableName;
                case (AttributeDataType.String):
                    return StringDataTagTableName;
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Returns the primary key name for the same table that GetInheritedTableName picks; for
        /// example, PngImage gives PK_ImageDataTags. Types not listed return string.Empty.
        /// </summary>
        public string GetInheritedTablePrimaryKey(AttributeDataType attributeDataType)
        {
            switch (attributeDataType)
            {
                case (AttributeDataType.DateTime):
                    return DateTimeDataTagPrimaryKey;
                case (AttributeDataType.Double):
                    return DoubleDataTagPrimaryKey;
                case (AttributeDataType.Geometry):
                    return BinaryDataTagPrimaryKey;
                case (AttributeDataType.JpgImage):
                case (AttributeDataType.BmpImage):
                case (AttributeDataType.GifImage):
                case (AttributeDataType.PngImage):
                    return ImageDataTagPrimaryKey;
                case (AttributeDataType.Int):
                    return IntDataTagPrimaryKey;
                case (AttributeDataType.String):
                    return StringDataTagPrimaryKey;
                default:
                    return string.Empty;
            }
        }
    }
}
