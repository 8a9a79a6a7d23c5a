#region

using System;
using System.Data.SqlServerCe;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage.SqlCe;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Symbology;

#endregion

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog {

    /// <summary>This class converts data between a <see cref="CatalogFeatureType" /> and a <see cref="SELVEREN.Common.Data.Database.DataBase" /> and vice versa</summary>
    public class SqlCeCatalogPartTypeConverter {
        
        #region position in query select used in the DataBase

        /// <summary>Part type name column</summary>
        private const int PartTypeNameOrdinal = 0;
        /// <summary>Geometry type column</summary>
        private const int GeometryTypeOrdinal = 1;
        /// <summary>Symbol settings id column</summary>
        private const int SymbolSettingsIdOrdinal = 2;
        /// <summary>First browser category column</summary>
        private const int BrowserCategory1Ordinal = 3;
        /// <summary>Second browser category column</summary>
        private const int BrowserCategory2Ordinal = 4;
        /// <summary>Third browser category column</summary>
        private const int BrowserCategory3Ordinal = 5;
        /// <summary>Symbol settings client id column</summary>
        private const int SymbolSettingsClientIdOrdinal = 6;
        #endregion

        /// <summary>Gets the attributes from the catalogPartType parametere and fills the corresponding fields in the SqlCeCatalogUpdatableRecord</summary>
        /// <param name="record">SELVEREN.Common.Data.Database.UpdatableRecord in which the data will be filled</param>
        /// <param name="catalogFeatureType">the catalogPartType that acts as a data source</param>
        public void Fill(SqlCeUpdatableRecord record, CatalogFeatureType catalogFeatureType) {
            // The ordinals follow the column order of the select used with this record; changing
            // the query order means changing the constants above.
            record[PartTypeNameOrdinal] = catalogFeatureType.Name;
            // The geometry type is stored as a short, and GetPartType reads it back as a short.
            // Both sides must agree on that width.
            record[GeometryTypeOrdinal] = (short)catalogFeatureType.GeometryType;
            record[SymbolSettingsIdOrdinal] = catalogFeatureType.SymbolSettingsKey.Id;
            // Id and ClientId are written as a pair and read back together into one Key.
            record[SymbolSettingsClientIdOrdinal] = catalogFeatureType.SymbolSettingsKey.ClientId;
            record[BrowserCategory1Ordinal] = catalogFeatureType.BrowserCategory1;
            record[BrowserCategory2Ordinal] = catalogFeatureType.BrowserCategory2;
            record[BrowserCategory3Ordinal] = catalogFeatureType.BrowserCategory3;
        }
        
        /// <summary>Gets the attributes from the feature parameter and fills the corresponding fields in the CatalogRecord</summary>
        /// <param name="resultSet">SqlCeResultSet that will save the data</param>
        /// <param name="catalogFeatureType">the catalogPartType that acts as a data source</param>
        public void Fill(SqlCeResultSet resultSet, CatalogFeatureType catalogFeatureType) {
            resultSet.SetString(PartTypeNameOrdinal, catalogFeatureType.Name);
            resultSet.SetInt16(GeometryTypeOrdinal, (short)catalogFeatureType.GeometryType);
            resultSet.SetInt32(SymbolSettingsIdOrdinal, catalogFeatureType.SymbolSettingsKey.Id);
            resultSet.SetGuid(SymbolSettingsClientIdOrdinal, catalogFeatureType.SymbolSettingsKey.ClientId);
            // SetValue is used because a browser category may be null, where SetString would not
            // accept it.
            resultSet.SetValue(BrowserCategory1Ordinal, catalogFeatureType.BrowserCategory1);
            resultSet.SetValue(BrowserCategory2Ordinal, catalogFeatureType.BrowserCategory2);
            resultSet.SetValue(BrowserCategory3Ordinal, catalogFeatureType.BrowserCategory3);
        }

        /// <summary>Creates a CatalogPartType and fills it with values from the <see cref="SqlCeDataReader" /> </summary>
        /// <param name="dataReader">The data reader object from a Database</param>
        /// <param name="catalogId"></param>
        /// <returns>CatalogFeatureType filled</returns>
        public CatalogFeatureType GetPartType(SqlCeDataReader dataReader, Guid catalogId) {
            string partTypeName = SqlCeAttributeParser.GetStringFromAttribute(dataReader[PartTypeNameOrdinal]);
            // Enum.ToObject does not check that the stored number is a defined GeometryType, and a
            // null column gives 0.
            GeometryType geomType = (GeometryType)Enum.ToObject(typeof(GeometryType), SqlCeAttributeParser.GetShortFromAttribute(dataReader[GeometryTypeOrdinal]));
            int symbolSettingId = SqlCeAttributeParser.GetIntFromAttribute(dataReader[SymbolSettingsIdOrdinal]);
            Guid symbolSettingsClientId = SqlCeAttributeParser.GetGuidFromAttribute(dataReader[SymbolSettingsClientIdOrdinal]);
            string browserCategory1 = SqlCeAttributeParser.GetStringFromAttribute(dataReader[BrowserCategory1Ordinal]);
            string browserCategory2 = SqlCeAttributeParser.GetStringFromAttribute(dataReader[BrowserCategory2Ordinal]);
            string browserCategory3 = SqlCeAttributeParser.GetStringFromAttribute(dataReader[BrowserCategory3Ordinal]);

            // Null categories come back as empty strings, so a value that was null when written
            // reads back as "".
            CatalogFeatureType catalogFeatureType = new CatalogFeatureType(partTypeName, geomType, catalogId) {
                SymbolSettingsKey = new Key(symbolSettingId, symbolSettingsClientId),
                BrowserCategory1 = browserCategory1,
                BrowserCategory2 = browserCategory2,
                BrowserCategory3 = browserCategory3
            };
            return catalogFeatureType;
        }
    }
}
