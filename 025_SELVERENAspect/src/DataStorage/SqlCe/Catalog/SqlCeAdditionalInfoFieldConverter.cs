/*
 * Converts between an InFieldAttribute and a SQL Server Compact record whose four columns sit at
 * fixed ordinals. Fill writes the values in, and GetAdditionalInfoField builds an attribute back
 * from a reader row. Both methods depend on the same ordinal constants, so the two directions stay
 * in step only while those constants match the table layout.
 */
using System;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Features.Catalog;
using System.Data.SqlServerCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    /// <summary>
    /// This Class converts a <see cref="InFieldAttribute"/> into a sql ce object and vice versa.
    /// </summary>
    public class SqlCeAdditionalInfoFieldConverter
    {
        /// <summary>
        /// Data type and field type are stored as Int16 enum values. Name and part type name are
        /// stored as strings.
        /// </summary>
        private const int DATA_TYPE_ORDINAL = 2;
        private const int FIELD_NAME_ORDINAL = 0;
        private const int FIELD_TYPE_ORDINAL = 3;
        private const int PART_TYPE_NAME_ORDINAL = 1;

        public void Fill( SqlCeUpdatableRecord updatableRecord, InFieldAttribute fieldAttribute )
        {
            updatableRecord.SetString( FIELD_NAME_ORDINAL, fieldAttribute.FieldName );
            updatableRecord.SetString( PART_TYPE_NAME_ORDINAL, fieldAttribute.PartTypeName );
            updatableRecord.SetInt16( DATA_TYPE_ORDINAL, (short)fieldAttribute.AttributeDataType );
            updatableRecord.SetInt16( FIELD_TYPE_ORDINAL, (short)fieldAttribute.FieldType );
        }

        public InFieldAttribute GetAdditionalInfoField( SqlCeDataReader dataReader )
        {
            var fieldName = dataReader.GetString( FIELD_NAME_ORDINAL );
            var partTypeName = dataReader.GetString( PART_TYPE_NAME_ORDINAL );
            // Enum.ToObject does not check the stored number, so an unknown value gives an
            // undefined AttributeType instead of an exception.
            var attributeType = (AttributeType)Enum.ToObject( typeof(AttributeType), dataReader.GetInt16( FIELD_TYPE_ORDINAL ) );

            // A UserSelected row becomes a SelectableInFieldAttribute built from only the name and
            // part type, so its data type column is never read.
            if ( attributeType == AttributeType.UserSelected )
            {
                return new SelectableInFieldAttribute( fieldName, partTypeName );
            }

            var attributeDataType = (AttributeDataType)Enum.ToObject( typeof(AttributeDataType), dataReader.GetInt16( DATA_TYPE_ORDINAL ) );
            return new InFieldAttribute( fieldName, partTypeName, attributeDataType, attributeType );
        }
    }
}
