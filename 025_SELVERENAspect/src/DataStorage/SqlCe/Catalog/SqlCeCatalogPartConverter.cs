using System;
using System.Data.SqlServerCe;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    /// <summary>
    /// Converter object for taking catalog parts back and forth to the SqlCe database.
    /// </summary>
    public class SqlCeCatalogPartConverter
    {
        private const int IdOrdinal = 0;
        private const int ClientIdOrdinal = 1;
        private const int PartTypeNameOrdinal = 2;
        private const int GeometryTypeOrdinal = 3;

        /// <summary>
        /// Fills the specified updatable record.
        /// </summary>
        /// <param name="updatableRecord">The updatable record.</param>
        /// <param name="part">The part.</param>
        public void Fill(SqlCeUpdatableRecord updatableRecord, CatalogFeature part)
        {
            // Only the client ID and part type name are written; the Id and geometry type columns
            // are not set by this method.
            updatableRecord.SetGuid(ClientIdOrdinal, part.Key.ClientId);
            updatableRecord.SetString(PartTypeNameOrdinal, part.FeatureType.Name);
        }

        /// <summary>
        /// Gets the part.
        /// </summary>
        /// <param name="dataReader">The data reader.</param>
        /// <param name="catalogId">The catalog id.</param>
        /// <returns></returns>
        public CatalogFeature GetPart(SqlCeDataReader dataReader, Guid catalogId)
        {
            var id = dataReader.GetInt32(IdOrdinal);
            var clientId = dataReader.GetGuid(ClientIdOrdinal);
            var typeName = dataReader.GetString(PartTypeNameOrdinal);
            // The geometry type column is read through the parser rather than GetInt16.
            var geomType = (GeometryType)Enum.ToObject(typeof(GeometryType), SqlCeAttributeParser.GetShortFromAttribute(dataReader[GeometryTypeOrdinal]));

            // The catalog ID is not read from the row; it comes from the caller and is given to
            // every part read.
            var featureType = new CatalogFeatureType(typeName, geomType, catalogId);
            var key = new Key(id, clientId);
            var part = new CatalogFeature(featureType, key);
            return part;
        }
    }
}
