using System.Data.SqlServerCe;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    /// <summary>
    /// Converter for going between <see cref="SqlCeUpdatableRecord"/> and <see cref="SpatialFeatureType"/>.
    /// </summary>
    public class SqlCePartTypeConverter
    {
        #region Constants (7)

        /// <summary>
        /// Ordinals are column positions in the part type table; they must match its column order
        /// and be the same for both Fill overloads and for GetPartType.
        /// </summary>
        private const int CATALOG_ID_ORDINAL = 6;
        private const int GEOMETRY_TYPE_ORDINAL = 2;
        private const int IS_BASEMAP_ORDINAL = 4;
        private const int NAME_ORDINAL = 0;
        private const int SYMBOL_SETTINGS_CLIENT_ID_ORDINAL = 5;
        private const int SYMBOL_SETTINGS_ID_ORDINAL = 3;
        private const int WKID_ORDINAL = 1;

        #endregion Constants

        #region Methods (3)

        /// <summary>
        /// Fills the <see cref="SqlCeUpdatableRecord"/> with data from the part layer instance.
        /// </summary>
        /// <param name="record">The updatable record.</param>
        /// <param name="partLayer">The part layer instance.</param>
        public void Fill(SqlCeUpdatableRecord record, SpatialFeatureType partLayer)
        {
            record[NAME_ORDINAL] = partLayer.Name;
            //Need to cast it as short to store it in the contextual data base...
            //Enums lose their type when converted to a DB value.
            record[GEOMETRY_TYPE_ORDINAL] = (short) partLayer.GeometryType;
            // The well-known spatial reference ID is stored as a plain integer.
            record[WKID_ORDINAL] = partLayer.SpatialReferenceWkid;
            // The symbol settings key is split into two columns, its Id and ClientId, and rebuilt
            // as a Key when read.
            record[SYMBOL_SETTINGS_ID_ORDINAL] = partLayer.SymbolSettingsKey.Id;
            record[SYMBOL_SETTINGS_CLIENT_ID_ORDINAL] = partLayer.SymbolSettingsKey.ClientId;
            record[IS_BASEMAP_ORDINAL] = partLayer.IsBasemap;
            record[CATALOG_ID_ORDINAL] = partLayer.CatalogId;
        }

        /// <summary>
        /// Fills the <see cref="SqlCeResultSet"/> with data from the part layer instance.
        /// </summary>
        /// <param name="resultSet">The result set in the table from the datbase.</param>
        /// <param name="partLayer">The part layer instance.</param>
        public void Fill(SqlCeResultSet resultSet, SpatialFeatureType partLayer)
        {
            resultSet.SetString(NAME_ORDINAL, partLayer.Name);
            //Need to cast it as short to store it in the contextual data base...
            //Enums lose their type when converted to a DB value.
            resultSet.SetInt16(GEOMETRY_TYPE_ORDINAL, (short)partLayer.GeometryType);
            resultSet.SetInt32(WKID_ORDINAL, partLayer.SpatialReferenceWkid);
            resultSet.SetInt32(SYMBOL_SETTINGS_ID_ORDINAL, partLayer.SymbolSettingsKey.Id);
            resultSet.SetGuid(SYMBOL_SETTINGS_CLIENT_ID_ORDINAL, partLayer.SymbolSettingsKey.ClientId);
            resultSet.SetBoolean(IS_BASEMAP_ORDINAL, partLayer.IsBasemap);
            resultSet.SetGuid(CATALOG_ID_ORDINAL, partLayer.CatalogId);
        }

        /// <summary>
        /// Gets the part instance from the <see cref="SqlCeDataReader"/>.
        /// </summary>
        /// <param name="reader">The reader.</param>
        /// <returns>A <see cref="SpatialFeatureType"/> instance populated by the reader.</returns>
        public SpatialFeatureType GetPartType(SqlCeDataReader reader)
        {
            // Values go through SqlCeAttributeParser instead of typed reader calls, so reading
            // does not depend on the reader's typed getters for each column.
            var name = SqlCeAttributeParser.GetStringFromAttribute(reader[NAME_ORDINAL]);
            // The stored short is turned back into the enum; a number with no matching
            // GeometryType still converts without error.
            var geometryType = (GeometryType)System.Enum.ToObject(typeof(GeometryType), 
                SqlCeAttributeParser.GetShortFromAttribute(reader[GEOMETRY_TYPE_ORDINAL]));
            var wkid = SqlCeAttributeParser.GetIntFromAttribute(reader[WKID_ORDINAL]);
            var symbolSettingsId = SqlCeAttributeParser.GetIntFromAttribute(reader[SYMBOL_SETTINGS_ID_ORDINAL]);
            var symbolSettingsClientId = SqlCeAttributeParser.GetGuidFromAttribute(reader[SYMBOL_SETTINGS_CLIENT_ID_ORDINAL]);
            var isBasemap = SqlCeAttributeParser.GetBooleanFromAttribute(reader[IS_BASEMAP_ORDINAL]);
            var catalogId = SqlCeAttributeParser.GetGuidFromAttribute(reader[CATALOG_ID_ORDINAL]);

            // A type read from the database is marked as not new, so saving it again is treated as
            // existing data.
            var part = new SpatialFeatureType(name, geometryType, catalogId)
                        {
                            IsNew = false, 
                            SpatialReferenceWkid = wkid,
                            SymbolSettingsKey = new Key(symbolSettingsId, symbolSettingsClientId),
                            IsBasemap = isBasemap
                        };
            return part;
        }

        #endregion Methods
    }
}
