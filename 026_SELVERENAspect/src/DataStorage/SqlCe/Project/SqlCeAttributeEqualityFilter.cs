/*
 * Finds stored features whose named attribute compares to a fixed value, either in bulk through
 * one SQL query or one object at a time in memory. The constructor checks the storage and builds
 * the query text once, from the filter's data type and comparison. GetMatchingObjectKeys binds the
 * four parameters to that text and turns each row into a Key. IsObjectIncluded loads a single
 * attribute and calls the generic IsIncluded. IsIncluded orders its comparison so that both paths
 * give the same answer: the attribute value is tested against the filter value.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    [Serializable]
    public class SqlCeAttributeEqualityFilter : AttributeEqualityFilter
    {
        /// <summary>
        /// One mapper is shared by every instance and reached through TableMapper. It resolves the
        /// value table for a data type.
        /// </summary>
        private static readonly SqlCeAttributeTableMapper InternalTableMapper = new SqlCeAttributeTableMapper();
        private readonly string _matchQuery;
        private readonly SqlCeProjectStorage _storage;

        private readonly DbDataHandler _handler = new DbDataHandler();
        
        public SqlCeAttributeEqualityFilter(SqlCeProjectStorage storage, string attributeName, EqualityFilterComparison comparison, object comparisonValue, AttributeDataType dataType)
            : base(attributeName, comparison, comparisonValue)

        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }
            
            ComparisonValue = comparisonValue;
            DataType = dataType;
            _storage = storage;
            // This must run after DataType is assigned, because GetMatchQuery picks the value
            // table from it. A Comparison outside the five handled values makes GetComparator
            // throw here, so an invalid filter fails when it is built, not when it is first
            // queried.
            _matchQuery = GetMatchQuery();
        }

        public AttributeDataType DataType { get; private set; }

        protected static SqlCeAttributeTableMapper TableMapper
        {
            get { return InternalTableMapper; }
        }

        public override IList<Key> GetMatchingObjectKeys(LayerKey layerKey)
        {
            var matchingKeys = new List<Key>();
            
            using (var command = _storage.GetTextCommand())
            {
                command.CommandText = _matchQuery;
                // Only values are bound as parameters. The table name and comparator are already
                // part of the query text.
                command.Parameters.AddWithValue("@value", this.ComparisonValue);
                command.Parameters.AddWithValue("@layerName", layerKey.LayerName);
                command.Parameters.AddWithValue("@catalogId", layerKey.CatalogId);
                command.Parameters.AddWithValue("@name", this.AttributeName);

                using (var reader = _storage.GetReaderForSqlCommand(command))
                {
                    while (reader.Read())
                    {
                        // Column 0 is PartId and column 1 is PartClientId, matching the SELECT
                        // order in GetMatchQuery.
                        int id = _handler.GetInt32(0, reader);
                        Guid clientId = _handler.GetGuid(1, reader);
                        matchingKeys.Add(new Key(id, clientId));
                    }
                }
            }

            return matchingKeys;
        }

        public override bool IsObjectIncluded(Key objectKey)
        {
            // A missing attribute, or one stored with another data type, excludes the object
            // rather than throwing.
            FeatureAttribute attribute = _storage.GetAttributeByName(objectKey, AttributeName);

            // attribute does not exist
            if (attribute == null)
            {
                return false;
            }

            // attribute is different type
            if (attribute.DataType != DataType)
            {
                return false;
            }

            // value matches filter
            switch (DataType)
            {
                case AttributeDataType.String:
                    // These casts assume ComparisonValue holds the CLR type that matches DataType.
                    // A mismatched value, such as a long for Int, throws InvalidCastException.
                    return this.IsIncluded((string) ComparisonValue, (string) attribute.GetValue());
                case AttributeDataType.Int:
                    return this.IsIncluded((int) ComparisonValue, (int) attribute.GetValue());
                case AttributeDataType.Double:
                    return this.IsIncluded((double) ComparisonValue, (double) attribute.GetValue());
                case AttributeDataType.DateTime:
                    return this.IsIncluded((DateTime) ComparisonValue, (DateTime) attribute.GetValue());
                default:
                    return false;
            }
        }

        private string GetComparator()
        {
            switch (Comparison)
            {
                case EqualityFilterComparison.Equal:
                    return "=";
                case EqualityFilterComparison.GreaterThan:
                    return ">";
                case EqualityFilterComparison.LessThan:
                    return "<";
                case EqualityFilterComparison.GreaterThanOrEqual:
                    return ">=";
                case EqualityFilterComparison.LessThanOrEqual:
                    return "<=";
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        private string GetMatchQuery()
        {
            string valueTable = TableMapper.GetInheritedTableName(DataType);
            string comparator = GetComparator();

            var sb = new StringBuilder();
            sb.Append("SELECT PartId, PartClientId FROM ");
            sb.Append(valueTable);
            
            sb.Append(" INNER JOIN Parts ");
            sb.Append("ON Parts.Id=");
            sb.Append(valueTable);
            sb.Append(".PartId AND Parts.ClientId=");
            sb.Append(valueTable);
            sb.Append(".PartClientId ");

            sb.Append("LEFT JOIN DeletedFeatures ON Parts.Id = DeletedFeatures.Id AND Parts.ClientId = DeletedFeatures.ClientId ");

            sb.Append("WHERE DeletedFeatures.Id IS NULL AND ");
            sb.Append(valueTable);
            sb.Append(".Name=@name AND Parts.PartTypeName=@layerName AND Parts.PartTypeCatalogId=@catalogId AND ");
            sb.Append(valueTable);
            sb.Append(".Value ");
            sb.Append(comparator);
            sb.Append(" @value;");
            return sb.ToString();
        }

        private bool IsIncluded<T>(T comparisonValue, T attributeValue) where T: IComparable<T>
        {
            switch (Comparison)
            {
                case EqualityFilterComparison.Equal:
                    return comparisonValue.CompareTo(attributeValue) == 0;
                case EqualityFilterComparison.GreaterThan:
                    return comparisonValue.CompareTo(attributeValue) < 0;
                case EqualityFilterComparison.LessThan:
                    return comparisonValue.CompareTo(attributeValue) > 0;
                case EqualityFilterComparison.GreaterThanOrEqual:
                    return comparisonValue.CompareTo(attributeValue) <= 0;
                case EqualityFilterComparison.LessThanOrEqual:
                    return comparisonValue.CompareTo(attributeValue) >= 0;
                default:
                    return false;
            }
        }
    }
}
