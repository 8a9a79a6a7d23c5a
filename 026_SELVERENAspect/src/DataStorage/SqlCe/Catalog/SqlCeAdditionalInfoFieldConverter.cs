/*
 * Converts catalog field attributes to and from SQL Server Compact records using fixed column
 * ordinals. Fill writes the name, part type name, data type and field type into an updatable
 * record, and GetAdditionalInfoField reads the same columns back into an attribute object. Both
 * methods rely on the table's columns being in the order the constants give.
 */
using System;
using System.Data.Common;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeAdditionalInfoFieldConverter
    {
        // Constants
        const int FIELD_NAME_ORDINAL = 0;
        const int PART_TYPE_NAME_ORDINAL = 1;
        const int DATA_TYPE_ORDINAL = 2;
        const int FIELD_TYPE_ORDINAL = 3;

        public void Fill(SqlCeUpdatableRecord updatableRecord, InFieldAttribute fieldAttribute)
        {
            updatableRecord.SetString(FIELD_NAME_ORDINAL, fieldAttribute.FieldName);
            updatableRecord.SetString(PART_TYPE_NAME_ORDINAL, fieldAttribute.PartTypeName);
            // Both enums are stored as Int16 columns. Reading them back uses Enum.ToObject, which
            // accepts any stored number, whether or not it is a defined member.
            updatableRecord.SetInt16(DATA_TYPE_ORDINAL, ((short)fieldAttribute.AttributeDataType));
            updatableRecord.SetInt16(FIELD_TYPE_ORDINAL, ((short)fieldAttribute.FieldType));
        }

        public InFieldAttribute GetAdditionalInfoField(SqlCeDataReader dataReader)
        {
            // AdditionalInfo already exists. We have enough information to create the AdditionalInfoField.
            string fieldName = dataReader.GetString(FIELD_NAME_ORDINAL);
            string partTypeName = dataReader.GetString(PART_TYPE_NAME_ORDINAL);
            var attributeType = (AttributeType) Enum.ToObject(typeof (AttributeType), dataReader.GetInt16(FIELD_TYPE_ORDINAL));

            // UserSelected rows skip the data type column, because SelectableInFieldAttribute
            // always uses String.
            if (attributeType == AttributeType.UserSelected)
                return new SelectableInFieldAttribute(fieldName, partTypeName);

            var attributeDataType = (AttributeDataType)Enum.ToObject(typeof(AttributeDataType), dataReader.GetInt16(DATA_TYPE_ORDINAL));

            //not a selectable attribute
            return new InFieldAttribute(fieldName, partTypeName, attributeDataType, attributeType);
        }

    }
}
