/*
 * Maps feature attributes to and from SQL Server Compact rows by fixed column ordinals. Rows use
 * one of two layouts. The base layout holds name, attribute type, data type, part id and part
 * client id. The inherited layout holds value, name, part id and part client id, followed by
 * columns specific to the attribute type. Each write method has two overloads: one fills a new
 * SqlCeUpdatableRecord, the other updates the current row of a SqlCeResultSet. GetAttribute builds
 * an attribute and its part key from base-layout columns, and SetAttributeValue fills an existing
 * attribute from inherited-layout columns.
 */
using System;
using System.Data;
using System.Data.SqlServerCe;

using ESRI.ArcGIS.Mobile.Geometries;

using SELVEREN.Aspect.DataStorage.SqlCe.Project;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Common.Data;

namespace SELVEREN.Aspect.DataStorage.SqlCe
{
    public class SqlCeAttributeConverter
    {
        /// <summary>
        /// These are the base-layout column positions; FillBase and both GetAttribute methods rely
        /// on them.
        /// </summary>
        private const int BaseDataTypeOrdinal = 2;
        private const int BaseNameOrdinal = 0;
        private const int BasePartClientIdOrdinal = 4;
        private const int BasePartIdOrdinal = 3;
        private const int BaseTypeOrdinal = 1;
        
        /// <summary>
        /// After the shared inherited columns 0 to 3, ordinal 4 is IsMultiline for string
        /// attributes but the symbol id for geometry attributes. FillInherited takes only one of
        /// the two branches for any attribute.
        /// </summary>
        private const int GeometrySymbolClientIdOrdinal = 6;
        private const int GeometrySymbolIdOrdinal = 4;
        private const int GeometryTypeOrdinal = 5;

        private const int InheritedNameOrdinal = 1;
        private const int InheritedPartClientIdOrdinal = 3;
        private const int InheritedPartIdOrdinal = 2;
        private const int InheritedValueOrdinal = 0;
        private const int IsMultilineOrdinal = 4;        

        /// <summary>
        /// Enums are stored as Int16, and the part key is split into its Id and ClientId columns.
        /// </summary>
        public void FillBase(SqlCeUpdatableRecord record, FeatureAttribute attribute, SpatialFeature part)
        {
            
            record[BaseNameOrdinal] = attribute.Name;
            record[BaseDataTypeOrdinal] = (short)attribute.DataType;
            record[BaseTypeOrdinal] = (short)attribute.AttributeType; 
            record[BasePartIdOrdinal] = part.Key.Id;
            record[BasePartClientIdOrdinal] = part.Key.ClientId;
        }
        

        /// <summary>
        /// Updates only name, attribute type and data type on the current row; the part key columns
        /// keep their existing values.
        /// </summary>
        public void FillBase(SqlCeResultSet resultSet, FeatureAttribute attribute)
        {
            resultSet.SetString(BaseNameOrdinal, attribute.Name);
            resultSet.SetInt16(BaseTypeOrdinal, (short)attribute.AttributeType);
            resultSet.SetInt16(BaseDataTypeOrdinal, (short)attribute.DataType);
        }

        /// <summary>
        /// Writes the value, name and part key, then the string or geometry extra columns.
        /// </summary>
        public void FillInherited(SqlCeUpdatableRecord record, FeatureAttribute attribute)
        {
            if (attribute is BinaryAttribute)
            {

                var binaryAttribute = attribute as BinaryAttribute;

                // The value column is cleared first, so a binary value that yields no chunks
                // leaves the column null.
                record.SetValue(InheritedValueOrdinal, null);

                // One buffer of ChunkSize bytes is reused, and each SetBytes writes only bytesRead
                // bytes. For example, with a ChunkSize of 4096 and a 10000-byte value, the writes
                // land at offsets 0, 4096 and 8192, and the last one is 1808 bytes.
                var chunk = new byte[binaryAttribute.ChunkSize];
                using (var chunker = binaryAttribute.GetChunkerForValue())
                {
                    int bytesRead = chunker.FillNextChunk(chunk);
                    long totalBytesRead = 0;
                    while (bytesRead > 0)
                    {
                        record.SetBytes(InheritedValueOrdinal, totalBytesRead, chunk, 0, bytesRead);

                        // The offset advances by the bytes actually read, so short chunks in
                        // the middle still land at the right offset.
                        totalBytesRead += bytesRead;
                        bytesRead = chunker.FillNextChunk(chunk);
                    }
                }
            }
            else
            {
                // A null value is stored as DBNull.
                object value = attribute.GetValue() ?? System.DBNull.Value;
                record[InheritedValueOrdinal] = value;
            }

            record[InheritedNameOrdinal] = attribute.Name;
            record[InheritedPartIdOrdinal] = attribute.PartKey.Id;
            record[InheritedPartClientIdOrdinal] = attribute.PartKey.ClientId;

            if (attribute is StringAttribute)
            {
                StringAttribute stringAttribute = attribute as StringAttribute;
                record[IsMultilineOrdinal] = stringAttribute.IsMultiLine;
            }
            else if (attribute is GeometryAttribute)
            {
                GeometryAttribute geometryAttribute = attribute as GeometryAttribute;
                record[GeometryTypeOrdinal] = (short)geometryAttribute.GeometryType;
                record[GeometrySymbolIdOrdinal] = geometryAttribute.SymbolSettingsKey.Id;
                record[GeometrySymbolClientIdOrdinal] = geometryAttribute.SymbolSettingsKey.ClientId;
            }
            
        }

        /// <summary>
        /// Mirrors the record overload but uses typed setters on the current row. Its order and
        /// branching must match that overload so both write the same columns.
        /// </summary>
        public void FillInherited(SqlCeResultSet resultSet, FeatureAttribute attribute)
        {
            if (attribute is BinaryAttribute)
            {

                var binaryAttribute = attribute as BinaryAttribute;

                resultSet.SetValue(InheritedValueOrdinal, null);

                var chunk = new byte[binaryAttribute.ChunkSize];
                using (var chunker = binaryAttribute.GetChunkerForValue())
                {
                    int bytesRead = chunker.FillNextChunk(chunk);
                    long totalBytesRead = 0;
                    while (bytesRead > 0)
                    {
                        resultSet.SetBytes(InheritedValueOrdinal, totalBytesRead, chunk, 0, bytesRead);
                        totalBytesRead += bytesRead;
                        bytesRead = chunker.FillNextChunk(chunk);
                    }
                }
            }
            else
            {
                object value = attribute.GetValue() ?? System.DBNull.Value;
                resultSet.SetValue(InheritedValueOrdinal, value);
            }

            resultSet.SetString(InheritedNameOrdinal, attribute.Name);
            resultSet.SetInt32(InheritedPartIdOrdinal, attribute.PartKey.Id);
            resultSet.SetGuid(InheritedPartClientIdOrdinal, attribute.PartKey.ClientId);

            if (attribute is StringAttribute)
            {
                StringAttribute stringAttribute = attribute as StringAttribute;
                resultSet.SetBoolean(IsMultilineOrdinal, stringAttribute.IsMultiLine);
            }
            else if (attribute is GeometryAttribute)
            {
                GeometryAttribute geometryAttribute = attribute as GeometryAttribute;
                resultSet.SetInt16(GeometryTypeOrdinal, (short)geometryAttribute.GeometryType);
                resultSet.SetInt32(GeometrySymbolIdOrdinal, geometryAttribute.SymbolSettingsKey.Id);
                resultSet.SetGuid(GeometrySymbolClientIdOrdinal, geometryAttribute.SymbolSettingsKey.ClientId);
            }

        }

        /// <summary>
        /// Creates T through its public constructor taking a single string, passing the name
        /// column, then sets the part key and attribute type. The data type and value columns are
        /// not read here. Throws InvalidOperationException when T has no such constructor.
        /// </summary>
        public T GetAttribute<T>(SqlCeDataReader dataReader) where T : FeatureAttribute
        {
            string name = SqlCeAttributeParser.GetStringFromAttribute(dataReader[BaseNameOrdinal]);

            var type = typeof(T);
            var constructorInfo = type.GetConstructor(new Type[] { typeof(string) });
            if (constructorInfo != null)
            {
                var constructor = type.GetConstructor(new Type[] { typeof(string) });
                var attribute = (T)constructor.Invoke(new object[] { name });

                int partId = SqlCeAttributeParser.GetIntFromAttribute(dataReader[BasePartIdOrdinal]);
                Guid partClientId = SqlCeAttributeParser.GetGuidFromAttribute(dataReader[BasePartClientIdOrdinal]);

                attribute.PartKey = new Key(partId, partClientId);
                attribute.AttributeType = GetAttributeType(dataReader, BaseTypeOrdinal);
                

                return attribute;
            }
            throw new InvalidOperationException("The specified type did not have the required constructor");
        }

        /// <summary>
        /// DataTagFactory picks the attribute class from the stored data type. If the factory
        /// returns null, null is returned and the part key columns are never read.
        /// </summary>
        public FeatureAttribute GetAttribute(SqlCeDataReader reader)
        {
            var dataType = GetAttributeDataType(reader, BaseDataTypeOrdinal);
            string name = SqlCeAttributeParser.GetStringFromAttribute(reader[BaseNameOrdinal]);
            AttributeType attributeType = GetAttributeType(reader, BaseTypeOrdinal);
            FeatureAttribute result = DataTagFactory.CreateDataTag(dataType, name, attributeType);
            if (result != null)
            {
                int partId = SqlCeAttributeParser.GetIntFromAttribute(reader[BasePartIdOrdinal]);
                Guid partClientId = SqlCeAttributeParser.GetGuidFromAttribute(reader[BasePartClientIdOrdinal]);

                result.PartKey = new Key(partId, partClientId);
            }
            return result;
        }

        /// <summary>
        /// Reads an Int16 and converts it with Enum.ToObject. That call accepts numbers with no
        /// named member, so an unknown code comes back as an unnamed enum value instead of
        /// throwing.
        /// </summary>
        public AttributeDataType GetAttributeDataType(IDataRecord reader, int ordinal)
        {
            return (AttributeDataType)Enum.ToObject(typeof(AttributeDataType), _dataHandler.GetInt16(ordinal, reader));
        }

        public AttributeType GetAttributeType(IDataRecord reader, int ordinal)
        {
            return (AttributeType) Enum.ToObject(typeof (AttributeType), _dataHandler.GetInt16(ordinal, reader));
        }

        /// <summary>
        /// Copies the value, and then the string or geometry extras, from the current
        /// inherited-layout row into an existing attribute.
        /// </summary>
        public void SetAttributeValue(SqlCeResultSet resultSet, FeatureAttribute attribute)
        {
            var binaryAttribute = attribute as BinaryAttribute;
            if (binaryAttribute != null)
            {
                //Instead of retrieving the attribute from the DB and casting it to an IBinaryAttribute, we install a chunker to read the data directly from the field.
                if (!resultSet.IsDBNull(0))
                {
                    // Column 0 is the inherited value column. The chunker streams its bytes into
                    // the attribute and is disposed afterwards.
                    using (var byteArrayChunker = new SqlCeBinaryValueChunker(resultSet, 0))
                    {
                        binaryAttribute.SetValueFromChunker(byteArrayChunker);
                    }
                }
            }
            else
            {
                // In both branches, a DBNull value column leaves the attribute's current value in
                // place.
                if (!resultSet.IsDBNull(InheritedValueOrdinal))
                {
                    var val = resultSet.GetValue(InheritedValueOrdinal);
                    attribute.SetValue(val, true);
                }
            }
            // This is called after the value is loaded and before IsMultiLine and the geometry
            // properties are assigned.
            attribute.MakeClean();

            if (attribute is StringAttribute)
            {
                var stringAttribute = attribute as StringAttribute;
                // A DBNull IsMultiline column is read as false.
                var isMultiLine = false;

                if (!resultSet.IsDBNull(IsMultilineOrdinal))
                {
                    isMultiLine = resultSet.GetBoolean(IsMultilineOrdinal);
                }
                stringAttribute.IsMultiLine = isMultiLine;
            }

            if (attribute is GeometryAttribute)
            {
                var geometryAttribute = attribute as GeometryAttribute;
                // The geometry type, symbol id and symbol client id are read through the parser
                // helpers, then become GeometryType and SymbolSettingsKey.
                var geometryType = (GeometryType)Enum.ToObject(typeof(GeometryType), SqlCeAttributeParser.GetShortFromAttribute(resultSet[GeometryTypeOrdinal]));
                int symbolSettingsId = SqlCeAttributeParser.GetIntFromAttribute(resultSet[GeometrySymbolIdOrdinal]);
                Guid symbolSettingsClientId = SqlCeAttributeParser.GetGuidFromAttribute(resultSet[GeometrySymbolClientIdOrdinal]);

                geometryAttribute.GeometryType = geometryType;
                geometryAttribute.SymbolSettingsKey = new Key(symbolSettingsId, symbolSettingsClientId);
            }
        }

        private readonly DbDataHandler _dataHandler = new DbDataHandler();


    }
}
