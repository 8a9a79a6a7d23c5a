/*
 * Finds and tests parts whose named string attribute passes one fixed comparison, against a SQL
 * Server Compact project store. The constructor builds the SQL text once from Comparison.
 * GetMatchingObjectKeys runs that text for one layer, binding the comparison value and shaping it
 * into a LIKE pattern where needed. IsObjectIncluded loads a single part's attribute and applies
 * the same comparison in memory. When a comparison kind is added, the query switch, the parameter
 * shaping and the in-memory switch must all be changed together.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlServerCe;
using System.Text;

using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeAttributeStringFilter : AttributeStringFilter
    {
        
        /// <summary>
        /// Rejects a null storage. The query is built here, so an unsupported comparison throws
        /// NotSupportedException when the filter is constructed, not on first use.
        /// </summary>
        public SqlCeAttributeStringFilter(SqlCeProjectStorage storage, string attributeName, string comparisonValue, StringFilterComparison comparison)
            : base(attributeName, comparisonValue, comparison)
        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }

            _storage = storage;
            _matchQuery = GetMatchQuery();
        }        
        
        /// <summary>
        /// Returns the keys of parts in the given layer that are not deleted and whose tag passes
        /// the comparison. The list is empty when nothing matches.
        /// </summary>
        public override IList<Key> GetMatchingObjectKeys(LayerKey layerKey)
        {
            var result = new List<Key>();
            // The command and its reader are both disposed by the using blocks once the rows have
            // been read.
            using (var cmd = _storage.GetTextCommand())
            {
                cmd.CommandText = _matchQuery;
                // IsExactly and IsNot bind the raw value, EndsWith binds "%value", and every other
                // kind binds "%value%". For example, Contains with "ab" sends "%ab%", while
                // EndsWith with "ab" sends "%ab".
                cmd.Parameters.AddWithValue("@value", Comparison == StringFilterComparison.IsExactly || Comparison == StringFilterComparison.IsNot ? ComparisonValue : string.Format(Comparison == StringFilterComparison.EndsWith ? "%{0}" : "%{0}%", ComparisonValue));
                cmd.Parameters.AddWithValue("@layerName", layerKey.LayerName);
                cmd.Parameters.AddWithValue("@catalogId", layerKey.CatalogId);
                cmd.Parameters.AddWithValue("@name", AttributeName);
                using (var reader = _storage.GetReaderForSqlCommand(cmd))
                {
                    while (reader.Read())
                    {
                        // Column 0 is PartId and column 1 is PartClientId, matching the SELECT
                        // order in GetMatchQuery; together the pair forms the part key.
                        var id = _handler.GetInt32(0, reader);
                        var clientId = _handler.GetGuid(1, reader);
                        result.Add(new Key(id, clientId));
                    }
                }
            }
            return result;
        }
        
        /// <summary>
        /// A part with no attribute of this name is excluded for every comparison, IsNullOrEmpty
        /// included.
        /// </summary>
        public override bool IsObjectIncluded(Key objectKey)
        {
            var attribute = _storage.GetAttributeByName<StringAttribute>(objectKey, AttributeName);
            if (attribute == null)
            {
                return false;
            }
            switch (Comparison)
            {
                case (StringFilterComparison.IsExactly):
                    // This is static object equality, so the match is ordinal and case-sensitive,
                    // and a null value matches only a null comparison value. EndsWith, Contains
                    // and DoesNotContain below ignore case instead.
                    return Equals(attribute.Value, ComparisonValue);
                case (StringFilterComparison.EndsWith):
                    return !string.IsNullOrEmpty(attribute.Value) && attribute.Value.EndsWith(ComparisonValue ?? string.Empty, StringComparison.OrdinalIgnoreCase);
                case (StringFilterComparison.Contains):
                    bool valueIsEmpty = string.IsNullOrEmpty(attribute.Value);
                    bool containsValueIsEmpty = string.IsNullOrEmpty(ComparisonValue);
                    // When both sides are empty, the part matches. An empty value with a non-empty
                    // comparison fails. Otherwise the search ignores case, so "XaBc" contains
                    // "AB".
                    if (valueIsEmpty && containsValueIsEmpty)
                    {
                        return true;
                    }

                    return valueIsEmpty ? false : attribute.Value.IndexOf(ComparisonValue ?? string.Empty, StringComparison.OrdinalIgnoreCase) >= 0;
                
                case (StringFilterComparison.DoesNotContain):
                    // Null on either side becomes empty before the search. An empty comparison
                    // value is found at index 0, so it excludes every part, while a null or empty
                    // attribute passes for any non-empty comparison.
                    var attributeValue = string.IsNullOrEmpty(attribute.Value) ? string.Empty : attribute.Value;
                    var comparisonMatch = string.IsNullOrEmpty(ComparisonValue) ? string.Empty : ComparisonValue;
                    var index = attributeValue.IndexOf(comparisonMatch, StringComparison.OrdinalIgnoreCase);
                    var applicable = index == -1;
                    return applicable;
                
                case (StringFilterComparison.IsNotNullOrEmpty):
                    return !string.IsNullOrEmpty(attribute.Value);
                
                case (StringFilterComparison.IsNullOrEmpty):
                    return string.IsNullOrEmpty(attribute.Value);
                
                case (StringFilterComparison.IsNot):
                    // This negates the IsExactly test, so a null value passes unless the
                    // comparison value is also null.
                    return !Equals(attribute.Value, ComparisonValue);
                default:
                    return false;
            }
        }

        /// <summary>
        /// Joins each string tag to its part on the Id/ClientId pair, filters by tag name, layer
        /// name and catalog id, and appends a value clause chosen by Comparison.
        /// </summary>
        private string GetMatchQuery()
        {
            var builder = new StringBuilder();
            builder.Append("SELECT PartId, PartClientId FROM ");
            builder.Append("StringDataTags");
            builder.Append(" INNER JOIN Parts ");
            builder.Append("ON Parts.Id=");
            builder.Append("StringDataTags");
            builder.Append(".PartId AND Parts.ClientId=");
            builder.Append("StringDataTags");
            builder.Append(".PartClientId ");
            // The left join, combined with "DeletedFeatures.Id IS NULL", drops every part that has
            // a row in DeletedFeatures.
            builder.Append("LEFT JOIN DeletedFeatures ON Parts.Id = DeletedFeatures.Id AND Parts.ClientId = DeletedFeatures.ClientId ");
            builder.Append("WHERE DeletedFeatures.Id IS NULL AND ");
            builder.Append("StringDataTags");
            // The value clause is wrapped in parentheses so that the OR added for IsNullOrEmpty
            // stays inside it and does not loosen the name, layer and catalog conditions.
            builder.Append(".Name=@name AND Parts.PartTypeName=@layerName AND Parts.PartTypeCatalogId=@catalogId AND (");
            builder.Append("StringDataTags");
            builder.Append(".Value");
            switch (Comparison)
            {
                case (StringFilterComparison.IsExactly):
                    builder.Append("=@value);");
                    break;
                case (StringFilterComparison.Contains):
                case (StringFilterComparison.EndsWith):
                    builder.AppendFormat(" LIKE @value);");
                    break;
                case (StringFilterComparison.DoesNotContain):
                    builder.AppendFormat(" NOT LIKE @value);");
                    break;
                case (StringFilterComparison.IsNotNullOrEmpty):
                    builder.AppendFormat(" IS NOT NULL AND ");
                    builder.Append("StringDataTags");
                    builder.Append(".Value != '');");
                    break;
                case (StringFilterComparison.IsNullOrEmpty):
                    builder.AppendFormat(" IS NULL OR ");
                    builder.Append("StringDataTags");
                    builder.Append(".Value = '');");
                    break;
                case (StringFilterComparison.IsNot):
                    builder.AppendFormat("<>@value);");
                    break;
                default:
                    throw new System.NotSupportedException("Unsupported string filter comparison " + Comparison);
            }
            return builder.ToString();
        }

        private readonly SqlCeProjectStorage _storage;
        /// <summary>
        /// The query text is built once in the constructor; Comparison cannot change afterwards, so
        /// the text stays valid.
        /// </summary>
        private readonly string _matchQuery;

        private readonly DbDataHandler _handler = new DbDataHandler();
        
    }
}
