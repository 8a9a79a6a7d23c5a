/*
 * Describes an additional-info field by field name, part type name, data type and attribute type,
 * and adds it to or removes it from an ICatalogStorage. Save throws InvalidOperationException when
 * the part type is missing and adds the field only when storage reports it absent, so saving twice
 * adds it once. Delete removes the field only when it exists, so deleting a missing field does
 * nothing.
 */
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class InFieldAttribute
    {
        public InFieldAttribute(string fieldName, string partTypeName, AttributeDataType attributeDataType, AttributeType attributeType)
        {
            FieldName = fieldName;
            PartTypeName = partTypeName;
            AttributeDataType = attributeDataType;
            FieldType = attributeType;
        }

        public string FieldName { get; set; }
        public string PartTypeName { get; set; }
        public AttributeDataType AttributeDataType { get; set; }
        /// <summary>
        /// Holds the AttributeType passed to the constructor as attributeType.
        /// </summary>
        public AttributeType FieldType { get; set; }

        public virtual void Save(ICatalogStorage storage)
        {
            if (!storage.DoesPartTypeExist(PartTypeName))
                throw new System.InvalidOperationException("The object type does not exist in the catalog.");

            var fieldExists = storage.DoesAdditionalInfoFieldExist(PartTypeName, FieldName);

            if (!fieldExists)
            {
                storage.Add(this);
            }
        }

        public virtual void Delete(ICatalogStorage storage)
        {
            var fieldExists = storage.DoesAdditionalInfoFieldExist(PartTypeName, FieldName);
            if (fieldExists)
                storage.Delete(this);
        }
    }
}
