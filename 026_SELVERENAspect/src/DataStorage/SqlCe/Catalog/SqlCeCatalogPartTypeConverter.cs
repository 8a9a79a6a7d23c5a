/*
 * Maps a catalog feature type to and from a SQL Server Compact row whose columns sit at fixed
 * positions. The two Fill overloads write the same seven values, one into an updatable record and
 * one into the current row of a result set, and GetPartType reads them back from a data reader.
 * Both directions rely on the ordinal constants, so moving a column means changing it here for
 * writing and reading alike.
 */
using System;
using System.Data.SqlServerCe;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage.SqlCe;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeCatalogPartTypeConverter
    {
        /// <summary>
        /// These are column positions, not a sequence: the symbol settings client id sits last, at
        /// 6, after the three browser categories.
        /// </summary>
        private const int PartTypeNameOrdinal = 0;
        private const int GeometryTypeOrdinal = 1;
        private const int SymbolSettingsIdOrdinal = 2;
        private const int BrowserCategory1Ordinal = 3;
        private const int BrowserCategory2Ordinal = 4;
        private const int BrowserCategory3Ordinal = 5;
        private const int SymbolSettingsClientIdOrdinal = 6;

        public void Fill(SqlCeUpdatableRecord record, CatalogFeatureType catalogFeatureType)
        {
            record[PartTypeNameOrdinal] = catalogFeatureType.Name;
            // Narrowed to short so the column holds a 16-bit value, which GetPartType reads back
            // as a short.
            record[GeometryTypeOrdinal] = (short) catalogFeatureType.GeometryType;
            record[SymbolSettingsIdOrdinal] = catalogFeatureType.SymbolSettingsKey.Id;
            record[SymbolSettingsClientIdOrdinal] = catalogFeatureType.SymbolSettingsKey.ClientId;
            record[BrowserCategory1Ordinal] = catalogFeatureType.BrowserCategory1;
            record[BrowserCategory2Ordinal] = catalogFeatureType.BrowserCategory2;
            record[BrowserCategory3Ordinal] = catalogFeatureType.BrowserCategory3;
        }

        public void Fill(SqlCeResultSet resultSet, CatalogFeatureType catalogFeatureType)
        {
            resultSet.SetString(PartTypeNameOrdinal, catalogFeatureType.Name);
            resultSet.SetInt16(GeometryTypeOrdinal, (short) catalogFeatureType.GeometryType);
            // The symbol settings key is split across two columns, its integer id and its client
            // Guid, and GetPartType rejoins them into a new Key.
            resultSet.SetInt32(SymbolSettingsIdOrdinal, catalogFeatureType.SymbolSettingsKey.Id);
            resultSet.SetGuid(SymbolSettingsClientIdOrdinal, catalogFeatureType.SymbolSettingsKey.ClientId);
            resultSet.SetValue(BrowserCategory1Ordinal, catalogFeatureType.BrowserCategory1);
            resultSet.SetValue(BrowserCategory2Ordinal, catalogFeatureType.BrowserCategory2);
            resultSet.SetValue(BrowserCategory3Ordinal, catalogFeatureType.BrowserCategory3);
        }

        public CatalogFeatureType GetPartType(SqlCeDataReader dataReader, Guid catalogId)
        {
            // Each value passes through SqlCeAttributeParser, so a database null gives a default
            // instead of failing: empty strings, id 0 and Guid.Empty.
            string name = SqlCeAttributeParser.GetStringFromAttribute(dataReader[PartTypeNameOrdinal]);
            // Enum.ToObject does not check membership, so a stored 99 becomes an undefined
            // GeometryType rather than an error.
            var geometryType =
                (GeometryType) Enum.ToObject(typeof (GeometryType),
                                             SqlCeAttributeParser.GetShortFromAttribute(dataReader[
                                                                                            GeometryTypeOrdinal]));
            int symbolSettingsId = SqlCeAttributeParser.GetIntFromAttribute(dataReader[SymbolSettingsIdOrdinal]);
            var symbolSettingsClientId =
                SqlCeAttributeParser.GetGuidFromAttribute(dataReader[SymbolSettingsClientIdOrdinal]);
            string browserCategory1 =
                SqlCeAttributeParser.GetStringFromAttribute(dataReader[BrowserCategory1Ordinal]);
            string browserCategory2 =
                SqlCeAttributeParser.GetStringFromAttribute(dataReader[BrowserCategory2Ordinal]);
            string browserCategory3 =
                SqlCeAttributeParser.GetStringFromAttribute(dataReader[BrowserCategory3Ordinal]);

            // The catalog id comes from the caller, not from the row.
            var catalogFeatureType = new CatalogFeatureType(name, geometryType, catalogId)
                                         {
                                             SymbolSettingsKey =
                                                 new Key(symbolSettingsId, symbolSettingsClientId),
                                             BrowserCategory1 = browserCategory1,
                                             BrowserCategory2 = browserCategory2,
                                             BrowserCategory3 = browserCategory3
                                         };
            return catalogFeatureType;
        }
    }
}
