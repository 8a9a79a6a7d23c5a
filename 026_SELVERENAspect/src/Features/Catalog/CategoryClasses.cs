/*
 * Defines two catalog data types. One is a field definition tied to a part type, which saves or
 * deletes itself through an ICatalogStorage. The other is an event argument that carries the found
 * part keys together with lists of category values.
 */
using System.Collections.ObjectModel;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features.Attributes;

namespace SELVEREN.Aspect.Features.Catalog
{
    public class InFieldAttribute
    {
        public InFieldAttribute(string fieldName, string partTypeName, AttributeDataType attributeDataType, AttributeType attributeType)
        {
            this.FieldName = fieldName;
            this.PartTypeName = partTypeName;
            this.AttributeDataType = attributeDataType;
            this.FieldType = attributeType;
        }

        public string FieldName { get; set; }
        public string PartTypeName { get; set; }
        public AttributeDataType AttributeDataType { get; set; }
        public AttributeType FieldType { get; set; }

        /// <summary>
        /// Saving needs the part type to exist, or it throws InvalidOperationException. A field
        /// with the same part type and field name is not added again, even if its data type or
        /// field type differ, so repeated saves are no-ops.
        /// </summary>
        public virtual void Save(ICatalogStorage storage)
        {
            if (!storage.DoesPartTypeExist(this.PartTypeName))
            {
                throw new System.InvalidOperationException("The object type does not exist in the catalog.");
            }

            //Only add it if it doesn't exist
            bool contains = storage.DoesAdditionalInfoFieldExist(this.PartTypeName, this.FieldName);
            if (!contains)
            {
                storage.Add(this);
            }
        }

        /// <summary>
        /// Deleting an absent field does nothing, and unlike Save it does not check that the part
        /// type exists.
        /// </summary>
        public virtual void Delete(ICatalogStorage storage)
        {
            bool contains = storage.DoesAdditionalInfoFieldExist(this.PartTypeName, this.FieldName);
            if (contains)
            {
                storage.Delete(this);
            }            
        }
    }

    public class CatalogFeaturesFoundEventArgs : System.EventArgs
    {
        public CatalogFeaturesFoundEventArgs(ReadOnlyCollection<Key> partsList, System.Collections.Generic.IList<ReadOnlyCollection<CatalogAttributeValue>> categoryValues)
        {
            this.Parts = partsList;
            this.CategoryValues = categoryValues;
        }

        public ReadOnlyCollection<Key> Parts { get; private set; }
        public System.Collections.Generic.IList<ReadOnlyCollection<CatalogAttributeValue>> CategoryValues { get; private set; }
    }
}
