/*
 * Maps a SpatialFeatureType to and from a seven-column row. Both Fill overloads write the same
 * seven values; one uses the indexer of an updatable record, the other uses the typed setters of a
 * result set. GetPartType reads each column through SqlCeAttributeParser and builds a part type
 * marked as not new. The ordinal constants fix the column order that all three methods share.
 */
using System.Data.SqlServerCe;
using SELVEREN.Aspect.ArcGIS.Geodatabase;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Aspect.Features;
using ESRI.ArcGIS.Mobile.Geometries;
using System;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCePartTypeConverter
    {
        /// <summary>
        /// Listed by name, but the column order is name 0, wkid 1, geometry type 2, symbol id 3,
        /// basemap 4, symbol client id 5 and catalog id 6.
        /// </summary>
        private const int CATALOG_ID_ORDINAL = 6;
        private const int GEOMETRY_TYPE_ORDINAL = 2;
        private const int IS_BASEMAP_ORDINAL = 4;
        private const int NAME_ORDINAL = 0;
        private const int SYMBOL_SETTINGS_CLIENT_ID_ORDINAL = 5;
        private const int SYMBOL_SETTINGS_ID_ORDINAL = 3;
        private const int WKID_ORDINAL = 1;

        #region Public Methods

        /// <summary>
        /// Fills a SqlCeUpdatableRecord with the property values contained in the part layer instance
        /// </summary>
        /// <param name="record">The Part Layer's SqlCeUpdatableRecord</param>
        /// <param name="partLayer">The Part Layer</param>
        public void Fill(SqlCeUpdatableRecord record, SpatialFeatureType partLayer)
        {
            record[NAME_ORDINAL] = partLayer.Name;
            // The geometry type enum is stored as a short, and GetPartType converts that short
            // back.
            record[GEOMETRY_TYPE_ORDINAL] = (short) partLayer.GeometryType;
            record[WKID_ORDINAL] = partLayer.SpatialReferenceWkid;
            // A symbol settings Key takes two columns, its Id and its ClientId.
            record[SYMBOL_SETTINGS_ID_ORDINAL] = partLayer.SymbolSettingsKey.Id;
            record[SYMBOL_SETTINGS_CLIENT_ID_ORDINAL] = partLayer.SymbolSettingsKey.ClientId;
            record[IS_BASEMAP_ORDINAL] = partLayer.IsBasemap;
            record[CATALOG_ID_ORDINAL] = partLayer.CatalogId;
        }

        /// <summary>
        /// Fills the Updatable ResultSet with the property values contained in the part layer instance
        /// </summary>
        /// <param name="resultSet">The Part Layer's SqlCeUpdatable ResultSet</param>
        /// <param name="partLayer">The Part Layer</param>
        public void Fill(SqlCeResultSet resultSet, SpatialFeatureType partLayer)
        {
            // Writes the same values as the record overload, through setters typed to each column.
            resultSet.SetString(NAME_ORDINAL, partLayer.Name);
            resultSet.SetInt16(GEOMETRY_TYPE_ORDINAL, (short) partLayer.GeometryType);
            resultSet.SetInt32(WKID_ORDINAL, partLayer.SpatialReferenceWkid);
            resultSet.SetInt32(SYMBOL_SETTINGS_ID_ORDINAL, partLayer.SymbolSettingsKey.Id);
            resultSet.SetGuid(SYMBOL_SETTINGS_CLIENT_ID_ORDINAL, partLayer.SymbolSettingsKey.ClientId);
            resultSet.SetBoolean(IS_BASEMAP_ORDINAL, partLayer.IsBasemap);
            resultSet.SetGuid(CATALOG_ID_ORDINAL, partLayer.CatalogId);
        }

        public SpatialFeatureType GetPartType(SqlCeDataReader reader)
        {
            string name = SqlCeAttributeParser.GetStringFromAttribute(reader[NAME_ORDINAL]);
            // Enum.ToObject does not check the number, so an unnamed geometry value still
            // converts.
            ESRI.ArcGIS.Mobile.Geometries.GeometryType geometryLayerType = (ESRI.ArcGIS.Mobile.Geometries.GeometryType) Enum.ToObject(typeof(ESRI.ArcGIS.Mobile.Geometries.GeometryType), SqlCeAttributeParser.GetShortFromAttribute(reader[GEOMETRY_TYPE_ORDINAL]));
            int wkid = SqlCeAttributeParser.GetIntFromAttribute(reader[WKID_ORDINAL]);
            int id = SqlCeAttributeParser.GetIntFromAttribute(reader[SYMBOL_SETTINGS_ID_ORDINAL]);
            Guid clientId = SqlCeAttributeParser.GetGuidFromAttribute(reader[SYMBOL_SETTINGS_CLIENT_ID_ORDINAL]);
            bool isBasemap = SqlCeAttributeParser.GetBooleanFromAttribute(reader[IS_BASEMAP_ORDINAL]);
            Guid catalogId = SqlCeAttributeParser.GetGuidFromAttribute(reader[CATALOG_ID_ORDINAL]);
            // Marked not new because it comes from storage; a symbol key stored as (3, G) becomes
            // Key(3, G), which equals the saved key under Key equality.
            var spatialFeatureType = new SpatialFeatureType(name, geometryLayerType, catalogId)
            {
                IsNew = false,
                SpatialReferenceWkid = wkid,
                SymbolSettingsKey = new Key(id, clientId),
                IsBasemap = isBasemap
            };
            return spatialFeatureType;
        }

        #endregion
    }
}
