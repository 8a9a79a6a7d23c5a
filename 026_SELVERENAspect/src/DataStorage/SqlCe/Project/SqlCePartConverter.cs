/*
 * Maps a spatial feature to and from a row of a SQL CE parts table by fixed column positions. Both
 * Fill overloads write the geometry as Esri shape bytes, plus the type name, catalog id and client
 * id, into an updatable record or the current result-set row. GetPart reads the same positions
 * back through SqlCeAttributeParser and builds a SpatialFeature. Because writing and reading share
 * the ordinal constants, the table's column order must match them.
 */
namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using System;
    using System.Data.SqlServerCe;
    using ESRI.ArcGIS.Mobile.Geometries;
    using SELVEREN.Aspect.Features;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Logging;

    /// <summary>
    /// Represents a utility class that provides time and
    /// memory efficient methods for filling Part objects 
    /// from an underlying SQL CE table.
    /// </summary>
    public class SqlCePartConverter
    {
        /// <summary>
        /// Column positions: part id 0, client id 1, geometry 2, type name 3, catalog id 4,
        /// geometry type 5. Neither Fill overload writes positions 0 or 5.
        /// </summary>
        private const int CLIENT_ID_ORDINAL = 1;
        private const int GEOMETRY_ORDINAL = 2;
        private const int GEOMETRY_TYPE_ORDINAL = 5;
        private const int PART_ID_ORDINAL = 0;
        private const int PART_TYPE_CATALOG_ID_ORDINAL = 4;
        private const int PART_TYPE_NAME_ORDINAL = 3;

        /// <summary>
        /// Fills the specified record.
        /// </summary>
        /// <param name="record">The record.</param>
        /// <param name="part">The part.</param>
        public void Fill(SqlCeUpdatableRecord record, SpatialFeature part)
        {
            // A feature with no geometry is stored as DBNull, which GetPart later reads back as a
            // null geometry.
            if (part.Geometry != null)
            {
                byte[] wkb = part.Geometry.ExportToEsriShape();
                record.SetValue(GEOMETRY_ORDINAL, wkb);
            }
            else
            {
                record.SetValue(GEOMETRY_ORDINAL, DBNull.Value);
            }

            // This overload assigns through the record indexer, while the result-set overload
            // below uses typed setters for the same columns.
            record[PART_TYPE_NAME_ORDINAL] = part.FeatureType.Name;
            record[PART_TYPE_CATALOG_ID_ORDINAL] = part.FeatureType.CatalogId;
            record[CLIENT_ID_ORDINAL] = part.Key.ClientId;
        }

        /// <summary>
        /// Fills the specified result set.
        /// </summary>
        /// <param name="resultSet">The result set.</param>
        /// <param name="part">The part.</param>
        public void Fill(SqlCeResultSet resultSet, SpatialFeature part)
        {
            if (part.Geometry != null)
            {
                resultSet.SetValue(GEOMETRY_ORDINAL, part.Geometry.ExportToEsriShape());
            }
            else
            {
                resultSet.SetValue(GEOMETRY_ORDINAL, DBNull.Value);
            }

            resultSet.SetString(PART_TYPE_NAME_ORDINAL, part.FeatureType.Name);
            resultSet.SetGuid(PART_TYPE_CATALOG_ID_ORDINAL, part.FeatureType.CatalogId);
            resultSet.SetGuid(CLIENT_ID_ORDINAL, part.Key.ClientId);
        }

        /// <summary>
        /// Gets a part object from the data reader.
        /// </summary>
        /// <param name="dataReader">The data reader.</param>
        /// <returns>A part object.</returns>
        public SpatialFeature GetPart(SqlCeDataReader dataReader)
        {
            string partTypeName = SqlCeAttributeParser.GetStringFromAttribute(dataReader[PART_TYPE_NAME_ORDINAL]);
            Guid partTypeCatalogId = SqlCeAttributeParser.GetGuidFromAttribute(dataReader[PART_TYPE_CATALOG_ID_ORDINAL]);
            // The stored short is converted with Enum.ToObject, which does not check the value.
            // For example, a stored 2 becomes the GeometryType with underlying value 2, even if no
            // member has that value.
            GeometryType geometryType = (GeometryType)Enum.ToObject(
                typeof(GeometryType), SqlCeAttributeParser.GetShortFromAttribute(dataReader[GEOMETRY_TYPE_ORDINAL]));

            var partType = new SpatialFeatureType(partTypeName, geometryType, partTypeCatalogId);
            int partId = SqlCeAttributeParser.GetIntFromAttribute(dataReader[PART_ID_ORDINAL]);
            Guid clientId = SqlCeAttributeParser.GetGuidFromAttribute(dataReader[CLIENT_ID_ORDINAL]);

            Geometry geometry = null;
            // A DBNull in the Geometry column, or a value that is not a byte array, leaves
            // geometry null. The feature is then built without a shape.
            if (dataReader["Geometry"] != DBNull.Value)
            {
                object geometryBytes = dataReader.GetValue(GEOMETRY_ORDINAL);
                var wkb = geometryBytes as byte[];
                if (wkb != null)
                {
                    geometry = Geometry.CreateFromEsriShape(wkb);
                }
            }

            // If the SpatialFeature constructor throws, the row's identifying values, the geometry
            // and the exception are logged. The method then returns null instead of rethrowing, so
            // callers must handle a null part.
            try
            {
                return new SpatialFeature(partType, new Key(partId, clientId), geometry);
            }
            catch (Exception ex)
            {
                ErrorLogger.ErrorFormatted(
                    "Failed to retrieve part from database: PartType:{0}, PartTypeCatalogId:{1}, GeometryType:{2}, PartId:{3}, ClientId:{4}",
                    partTypeName,
                    partTypeCatalogId,
                    geometryType,
                    partId,
                    clientId);
                ErrorLogger.Error(geometry != null ? geometry.ToString() : "Geometry: null");
                ErrorLogger.Error(ex.Message, ex);
            }

            return null;
        }
    }
}
