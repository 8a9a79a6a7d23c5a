using System;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using SELVEREN.Aspect.Features.Attributes;

    /// <summary>
    /// A SQL Ce attribute table mapper.
    /// </summary>
    public class SqlCeAttributeTableMapper
    {
        /// <summary>
        /// The binary data tag table name.
        /// </summary>
        private const string BinaryDataTagTableName = "BinaryDataTags";

        /// <summary>
        /// The date time data tag table name.
        /// </summary>
        private const string DateTimeDataTagTableName = "DateTimeDataTags";

        /// <summary>
        /// The double data tag table name.
        /// </summary>
        private const string DoubleDataTagTableName = "DoubleDataTags";

        /// <summary>
        /// The image data tag table name.
        /// </summary>
        private const string ImageDataTagTableName = "ImageDataTags";

        /// <summary>
        /// The int data tag table name.
        /// </summary>
        private const string IntDataTagTableName = "IntegerDataTags";

        /// <summary>
        /// The string data tag table name.
        /// </summary>
        private const string StringDataTagTableName = "StringDataTags";

        /// <summary>
        /// The binary data tag primary key.
        /// </summary>
        private const string BinaryDataTagPrimaryKey = "PK_BinaryDataTags";

        /// <summary>
        /// The date time data tag primary key.
        /// </summary>
        private const string DateTimeDataTagPrimaryKey = "PK_DateTimeDataTags";

        /// <summary>
        /// The double data tag primary key.
        /// </summary>
        private const string DoubleDataTagPrimaryKey = "PK_DoubleDataTags";

        /// <summary>
        /// The image data tag primary key.
        /// </summary>
        private const string ImageDataTagPrimaryKey = "PK_ImageDataTags";

        /// <summary>
        /// The int data tag primary key.
        /// </summary>
        private const string IntDataTagPrimaryKey = "PK_IntegerDataTags";

        /// <summary>
        /// The string data tag primary key.
        /// </summary>
        private const string StringDataTagPrimaryKey = "PK_StringDataTags";

        /// <summary>
        /// The get inherited table name.
        /// </summary>
        /// <param name="attributeDataType">The attribute data type.</param>
        /// <returns>The get inherited table name.</returns>
        public string GetInheritedTableName(AttributeDataType attributeDataType)
        {
            // Geometry values share the binary table, and all four image formats share a single
            // image table.
            switch (attributeDataType)
            {
                case AttributeDataType.DateTime:
                    return DateTimeDataTagTableName;
                case AttributeDataType.Double:
                    return DoubleDataTagTableName;
                case AttributeDataType.Geometry:
                    return BinaryDataTagTableName;
                case AttributeDataType.Int:
                    return IntDataTagTableName;
                case AttributeDataType.String:
                    return StringDataTagTableName;
                case AttributeDataType.JpgImage:
                case AttributeDataType.BmpImage:
                case AttributeDataType.GifImage:
                case AttributeDataType.PngImage:
                    return ImageDataTagTableName;
                // An unmapped type yields an empty string rather than an exception, so callers
                // must check for it.
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// The get inherited table primary key.
        /// </summary>
        /// <param name="attributeDataType">The attribute data type.</param>
        /// <returns>
        /// The get inherited table primary key.
        /// </returns>
        public string GetInheritedTablePrimaryKey(AttributeDataType attributeDataType)
        {
            // Each case must stay in step with GetInheritedTableName so that a type's table and
            // its key name always match.
            switch (attributeDataType)
            {
                case AttributeDataType.DateTime:
                    return DateTimeDataTagPrimaryKey;
                case AttributeDataType.Double:
                    return DoubleDataTagPrimaryKey;
                case AttributeDataType.Geometry:
                    return BinaryDataTagPrimaryKey;
                case AttributeDataType.Int:
                    return IntDataTagPrimaryKey;
                case AttributeDataType.String:
                    return StringDataTagPrimaryKey;
                case AttributeDataType.JpgImage:
                case AttributeDataType.BmpImage:
                case AttributeDataType.GifImage:
                case AttributeDataType.PngImage:
                    return ImageDataTagPrimaryKey;
                // An unmapped type yields an empty string here too, just as the table-name lookup
                // does.
                default:
                    return string.Empty;
            }
        }
    }
}
