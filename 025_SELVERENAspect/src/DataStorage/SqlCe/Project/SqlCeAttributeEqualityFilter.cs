/*
 * Filters feature parts by comparing one named attribute against a fixed value, in two ways that
 * agree. GetMatchingObjectKeys runs an SQL query against the project storage and returns the key
 * of every matching part that is not marked deleted. IsObjectIncluded checks a single object in
 * memory with the same comparison. The query text is built once in the constructor from DataType
 * and Comparison. Only the table name and the operator are written into that text. The value,
 * layer name, catalog id and attribute name are bound as parameters on each run.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using System.Text;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    [Serializable]
    public class SqlCeAttributeEqualityFilter : AttributeEqualityFilter
    {
        /// <summary>
        /// Built once in the constructor and reused by every GetMatchingObjectKeys call, so a
        /// filter's table and operator never change after construction.
        /// </summary>
        private readonly string _matchQuery;
        private readonly SqlCeProjectStorage _storage;
        private readonly DbDataHandler _handler = new DbDataHandler();

        /// <summary>
        /// Static and shared by all instances; it picks the typed attribute table for a data type.
        /// </summary>
        private static readonly SqlCeAttributeTableMapper InternalTableMapper = new SqlCeAttributeTableMapper();

        public SqlCeAttributeEqualityFilter(SqlCeProjectStorage storage, string attributeName, EqualityFilterComparison comparison, object comparisonValue, AttributeDataType dataType)
            : base(attributeName, comparison, comparisonValue)
        {
            if (storage == null)
                throw new ArgumentNullException("storage");

            ComparisonValue = comparisonValue;
            // DataType must be assigned before GetMatchQuery runs, because the table name in the
            // query is chosen from it. An unknown Comparison makes GetComparator throw here, so
            // such a filter is never constructed.
            DataType = dataType;
            _storage = storage;
            _matchQuery = GetMatchQuery();
        }

        public AttributeDataType DataType { get; private set; }

        protected static SqlCeAttributeTableMapper TableMapper
        {
            get { return InternalTableMapper; }
        }

        public override IList<Key> GetMatchingObjectKeys(LayerKey layerKey)
        {
            var keys = new List<Key>();
            using (var command = _storage.GetTextCommand())
            {
                command.CommandText = _matchQuery;
                // The four parameter names must match the placeholders written by GetMatchQuery.
                command.Parameters.AddWithValue("@value", ComparisonValue);
                command.Parameters.AddWithValue("@layerName", layerKey.LayerName);
                command.Parameters.AddWithValue("@catalogId", layerKey.CatalogId);
                command.Parameters.AddWithValue("@name", AttributeName);

                using (var reader = _storage.GetReaderForSqlCommand(command))
                {
                    while (reader.Read())
                    {
                        // Column 0 is PartId and column 1 is PartClientId, the order of the SELECT
                        // list in GetMatchQuery.
                        var partId = _handler.GetInt32(0, reader);
                        var clientId = _handler.GetGuid(1, reader);
                       
                        keys.Add(new Key(partId, clientId));
                    }
                }
            }
            return keys;
        }

        /// <summary>
        ///  Checks whether the attribute of the specified object matches the filter.
        /// </summary>
        /// <param name="objectKey"></param>
        /// <returns></returns>
        public override bool IsObjectIncluded(Key objectKey)
        {
            // A missing attribute excludes the object rather than throwing.
            var attribute = _storage.GetAttributeByName(objectKey, AttributeName);
            if (attribute == null)
                return false;

            // Rejecting a data type mismatch first means the casts below only run when the stored
            // value's type matches the filter's type.
            if (attribute.DataType != DataType)
                return false;

            switch (DataType)
            {
                case AttributeDataType.String:
                    return IsIncluded((string)ComparisonValue, (string)attribute.GetValue());
                case AttributeDataType.Int:
                    return IsIncluded((int)ComparisonValue, (int)attribute.GetValue());
                case AttributeDataType.Double:
                    return IsIncluded((double)ComparisonValue, (double)attribute.GetValue());
                case AttributeDataType.DateTime:
                    return IsIncluded((DateTime)ComparisonValue, (DateTime)attribute.GetValue());
                // Data types without a case never match in memory.
                default:
                    return false;
            }
        }

        /// <summary>
        ///     The string comparison to use in the equality filter, e.g. '>'
        /// </summary>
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
                    // Reached only for an unknown enum value; the exception leaves the
                    // constructor.
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        ///     Returns the select query needed to find all features that match the filter.
        /// </summary>
        /// <remarks>
        ///     To parameterize the query, the comparison value, layer name, catalog id and attribute name are passed as "@value", "@layerName", "@catalogId" and "@name"
        /// </remarks>
        private string GetMatchQuery()
        {
            // The table to search is based on what type of attributes the filter is operating over
            var tableName = TableMapper.GetInheritedTableName(DataType);  // Like "FeatureAttributesDouble"
            var comparator = GetComparator(); // ">"
            
            // For a Double filter with GreaterThan, the result ends "...WHERE DeletedFeatures.Id
            // IS NULL AND <table>.Name=@name AND Parts.PartTypeName=@layerName AND
            // Parts.PartTypeCatalogId=@catalogId AND <table>.Value > @value;".
            var buffer = new StringBuilder();
            buffer.Append("SELECT PartId, PartClientId FROM ");
            buffer.Append(tableName);
            buffer.Append(" INNER JOIN Parts ");
            
            buffer.Append("ON Parts.Id=");
            buffer.Append(tableName);
            buffer.Append(".PartId AND Parts.ClientId=");
            buffer.Append(tableName);
            buffer.Append(".PartClientId ");
          
            // The LEFT JOIN with the IS NULL test drops every part whose Id and ClientId appear in
            // DeletedFeatures.
            buffer.Append("LEFT JOIN DeletedFeatures ON Parts.Id = DeletedFeatures.Id AND Parts.ClientId = DeletedFeatures.ClientId ");
            buffer.Append("WHERE DeletedFeatures.Id IS NULL AND "); // Deleted features have been copied forward

            buffer.Append(tableName);
            buffer.Append(".Name=@name AND Parts.PartTypeName=@layerName AND Parts.PartTypeCatalogId=@catalogId AND ");
            
            buffer.Append(tableName);
            buffer.Append(".Value ");
            buffer.Append(comparator);
            buffer.Append(" @value;");

            return buffer.ToString();
        }

        /// <summary>
        ///     Checks to see if the specified value is included in the filter
        /// </summary>
        private bool IsIncluded<T>(T comparisonValue, T attributeValue) where T : IComparable<T>
        {
            // The comparison value is the left operand of CompareTo, so the signs look reversed
            // but mean "attribute <op> value", as in the SQL. For GreaterThan with value 5 and
            // attribute 7, 5.CompareTo(7) is negative, so the object is included.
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
