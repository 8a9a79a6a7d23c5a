/*
 * Filters a layer's objects by one string attribute in two ways. A SQL Server Compact query
 * returns the keys of all matching objects that are not deleted, and an in-memory test checks a
 * single object's attribute. The query text depends only on the comparison, so it is built once
 * and reused. The layer, attribute name and comparison value are bound as parameters on each call.
 * The storage supplies the commands, readers and attribute lookups for both paths.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;
using System.Data.Common;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeAttributeStringFilter : AttributeStringFilter
    {
        private readonly DbDataHandler _handler = new DbDataHandler();
        private readonly string _matchQuery;
        private readonly SqlCeProjectStorage _storage;

        public SqlCeAttributeStringFilter(SqlCeProjectStorage storage, string attributeName, string comparisonValue, StringFilterComparison comparison)
            : base(attributeName, comparisonValue, comparison)
        {
            // Storage is required because both matching paths use it. The query is built after the
            // base constructor has set Comparison, so an unsupported comparison throws
            // NotSupportedException here.
            if (storage == null) { throw new ArgumentNullException("storage"); }

            _storage = storage;
            _matchQuery = GetMatchQuery();
        }

        public override IList<Key> GetMatchingObjectKeys(LayerKey layerKey)
        {
            var results = new List<Key>();

            using (var cmd = _storage.GetTextCommand())
            {
                cmd.CommandText = _matchQuery;

                // The value is shaped to the comparison. IsExactly and IsNot bind it as is,
                // EndsWith prefixes a wildcard, and every other comparison wraps it, so 'test'
                // binds as 'test', '%test' or '%test%'. The null-or-empty comparisons still bind
                // it, though their query does not use it.
                cmd.Parameters.AddWithValue("@value", Comparison == StringFilterComparison.IsExactly || Comparison == StringFilterComparison.IsNot ? ComparisonValue : string.Format(Comparison == StringFilterComparison.EndsWith ? "%{0}" : "%{0}%", ComparisonValue));
                // LayerName and CatalogId are matched against Parts.PartTypeName and
                // Parts.PartTypeCatalogId.
                cmd.Parameters.AddWithValue("@layerName", layerKey.LayerName);
                cmd.Parameters.AddWithValue("@catalogId", layerKey.CatalogId);
                cmd.Parameters.AddWithValue("@name", AttributeName);

                using (var reader = _storage.GetReaderForSqlCommand(cmd))
                {
                    while (reader.Read())
                    {
                        // Columns are read in SELECT order, PartId then PartClientId, which
                        // together form the object key.
                        var partId = _handler.GetInt32(0, reader);
                        var clientId = _handler.GetGuid(1, reader);

                        results.Add(new Key(partId, clientId));
                    }
                }
            }

            return results;
        }

        public override bool IsObjectIncluded(Key objectKey)
        {
            // An object without the named attribute never matches under any comparison, including
            // DoesNotContain and IsNullOrEmpty.
            var attribute = _storage.GetAttributeByName<StringAttribute>(objectKey, AttributeName);
            if (attribute == null) { return false; }

            switch (Comparison)
            {
                case StringFilterComparison.IsExactly:
                    // Equals is ordinal and case-sensitive and treats two nulls as equal, unlike
                    // the case-insensitive checks below.
                    return Equals(attribute.Value, ComparisonValue);

                case StringFilterComparison.EndsWith:
                    // A null or empty attribute never matches. A null filter value is treated as
                    // empty, so any non-empty attribute matches it.
                    return !String.IsNullOrEmpty(attribute.Value) && attribute.Value.EndsWith(ComparisonValue ?? String.Empty, StringComparison.OrdinalIgnoreCase);

                case StringFilterComparison.Contains:
                {
                    // 'Sandstone' with filter 'STONE' matches case-insensitively. A non-empty
                    // attribute with an empty filter also matches, because IndexOf of an empty
                    // string returns 0.
                    var attributeStringHasValue = !String.IsNullOrEmpty(attribute.Value);
                    var filterStringHasValue = !String.IsNullOrEmpty(ComparisonValue);

                    // if the attribute and the filter string are both empty, call that a match.
                    if (!attributeStringHasValue && !filterStringHasValue) { return true; }

                    // otherwise, the attribute must be not null, and must include the filter string value.
                    return attributeStringHasValue && attribute.Value.IndexOf(ComparisonValue ?? String.Empty, StringComparison.OrdinalIgnoreCase) >= 0;
                }

                case StringFilterComparison.DoesNotContain:
                {
                    // Nulls become empty strings. An empty filter is found at index 0, so nothing
                    // passes, while an empty attribute passes any non-empty filter.
                    var attribStr  = String.IsNullOrEmpty(attribute.Value) ? String.Empty : attribute.Value;
                    var filterStr = String.IsNullOrEmpty(ComparisonValue) ? String.Empty : ComparisonValue;

                    return attribStr.IndexOf(filterStr, StringComparison.OrdinalIgnoreCase) == -1;
                }

                case StringFilterComparison.IsNotNullOrEmpty:
                    return !String.IsNullOrEmpty(attribute.Value);

                case StringFilterComparison.IsNullOrEmpty:
                    return String.IsNullOrEmpty(attribute.Value);

                case StringFilterComparison.IsNot:
                    return !Equals(attribute.Value, ComparisonValue);
            }

            // Any comparison not handled above counts as no match.
            return false;
        }

        private string GetMatchQuery()
        {
            var sb = new StringBuilder();

            // EXAMPLE
            //
            // SELECT PartId, PartClientId
            // FROM StringDataTags
            // INNER JOIN Parts
            // ON Parts.Id=StringDataTags.PartId 
            // AND Parts.ClientId=StringDataTags.PartClientId
            // LEFT JOIN DeletedFeatures on Parts.Id = DeletedFeatures.Id AND Parts.ClientId = DeletedFeatures.ClientId
            // WHERE DeletedFeatures.Id IS NULL 
            // AND StringDataTags.Name='Description' 
            // AND Parts.PartTypeName='interpretationpoint' 
            // AND Parts.PartTypeCatalogId='com.example.interpretation' 
            // AND (StringDataTags.Value LIKE '%test%');

            sb.Append("SELECT PartId, PartClientId FROM ");
            // The string attribute table is joined to Parts on both Id and ClientId. The left join
            // with the IS NULL test keeps only parts that have no DeletedFeatures row.
            sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
            sb.Append(" INNER JOIN Parts ");
            sb.Append("ON Parts.Id=");
            sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
            sb.Append(".PartId AND Parts.ClientId=");
            sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
            sb.Append(".PartClientId ");
            sb.Append("LEFT JOIN DeletedFeatures ON Parts.Id = DeletedFeatures.Id AND Parts.ClientId = DeletedFeatures.ClientId ");
            sb.Append("WHERE DeletedFeatures.Id IS NULL AND ");
            sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
            sb.Append(".Name=@name AND Parts.PartTypeName=@layerName AND Parts.PartTypeCatalogId=@catalogId AND (");
            sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
            sb.Append(".Value");

            // Each branch closes the parenthesis opened above, so the OR in the null-or-empty test
            // stays grouped inside the layer and name conditions. The LIKE forms rely on the
            // wildcards added when @value is bound.
            switch (Comparison)
            {
                case StringFilterComparison.IsExactly:
                    sb.Append("=@value);");
                    break;
                case StringFilterComparison.Contains:
                case StringFilterComparison.EndsWith:
                    sb.AppendFormat(" LIKE @value);");
                    break;

                case StringFilterComparison.DoesNotContain:
                    sb.AppendFormat(" NOT LIKE @value);");
                    break;

                case StringFilterComparison.IsNotNullOrEmpty:
                    sb.AppendFormat(" IS NOT NULL AND ");
                    sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
                    sb.Append(".Value != '');");
                    break;

                case StringFilterComparison.IsNullOrEmpty:
                    sb.AppendFormat(" IS NULL OR ");
                    sb.Append(SqlCeProjectStorage.STRING_OBJECT_TABLE_NAME);
                    sb.Append(".Value = '');");
                    break;

                case StringFilterComparison.IsNot:
                    sb.AppendFormat("<>@value);");
                    break;
                    
                default:
                    // This runs only from the constructor, so an unsupported comparison stops the
                    // filter from being created.
                    throw new NotSupportedException("Unsupported string filter comparison " + Comparison);
            }

            return sb.ToString();
        }
    }
}
