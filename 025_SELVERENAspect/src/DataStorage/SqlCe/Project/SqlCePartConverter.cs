namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using System;
    using System.Data.SqlServerCe;

    using ESRI.ArcGIS.Mobile.Geometries;

    using Features;

    using SELVEREN.Common.Logging;

    /// <summary>
    /// Class for converting an <see cref="ISpatialFeature"/> class to and from SqlCe.
    /// </summary>
    public class SqlCePartConverter
    {
        #region Constants

        /// <summary>
        /// These ordinals must match the column order of the parts table: id, client id, geometry,
        /// type name, catalog id, geometry type.
        /// </summary>
        private const int CLIENT_ID_ORDINAL = 1;
        private const int GEOMETRY_ORDINAL = 2;
        private const int GEOMETRY_TYPE_ORDINAL = 5;

        private const int PART_ID_ORDINAL = 0;
        private const int PART_TYPE_CATALOG_ID_ORDINAL = 4;
        private const int PART_TYPE_NAME_ORDINAL = 3;

        #endregion

        /// <summary>
        /// Fills a <see cref="SqlCeUpdatableRecord"/> with data found in an <see cref="ISpatialFeature"/>
        /// </summary>
        /// <param name="record">The <see cref="SqlCeUpdatableRecord"/> to fill.</param>
        /// <param name="part">The <see cref="ISpatialFeature"/> object who's data is filled in to the record. </param>
        public void Fill(SqlCeUpdatableRecord record, SpatialFeature part)
        {
            // A null geometry is written as DBNull, and GetPart reads DBNull back as a null
            // geometry.
            if (part.Geometry != null)
            {
                byte[] geomBytes = part.Geometry.ExportToEsriShape();
                record.SetValue(GEOMETRY_ORDINAL, geomBytes);
            }
            else
            {
                record.SetValue(GEOMETRY_ORDINAL, DBNull.Value);
            }

            // Neither Fill overload writes the part id or the geometry type column.
            record[PART_TYPE_NAME_ORDINAL] = part.FeatureType.Name;
            record[PART_TYPE_CATALOG_ID_ORDINAL] = part.FeatureType.CatalogId;
            record[CLIENT_ID_ORDINAL] = part.Key.ClientId;
        }

        /// <summary>
        /// Fills the provided <see cref="SqlCeResultSet"/> with data from the part.
        /// </summary>
        /// <param name="resultSet">The record to fill part data into.</param>
        /// <param name="part">The part containing the data to fill in 'record'.
        /// </param>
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
        /// Returns a part based on the data in the provided <see cref="SqlCeDataReader"/>
        /// </summary>
        /// <param name="dataReader">The record to get part data from.</param>
        /// <returns>A part constructed from the data provided in the 'record'</returns>
        public SpatialFeature GetPart(SqlCeDataReader dataReader)
        {
            var partTypeName = SqlCeAttributeParser.GetStringFromAttribute(dataReader[PART_TYPE_NAME_ORDINAL]);
            var partTypeCatalogID = SqlCeAttributeParser.GetGuidFromAttribute(dataReader[PART_TYPE_CATALOG_ID_ORDINAL]);
            // The stored short is cast straight to GeometryType. A value outside the enum is kept
            // as it is and raises no error.
            var geomType = (GeometryType)Enum.ToObject(typeof(GeometryType), SqlCeAttributeParser.GetShortFromAttribute(dataReader[GEOMETRY_TYPE_ORDINAL]));
            var partType = new SpatialFeatureType(partTypeName, geomType, partTypeCatalogID);

            var partID = SqlCeAttributeParser.GetIntFromAttribute(dataReader[PART_ID_ORDINAL]);
            Guid partClientId = SqlCeAttributeParser.GetGuidFromAttribute(dataReader[CLIENT_ID_ORDINAL]);

            Geometry geom = null;
            // The geometry column is checked by its name here but read by its ordinal below. Both
            // have to refer to the same column.
            if (dataReader["Geometry"] != DBNull.Value)
            {
                byte[] bytesPacket = dataReader.GetValue(GEOMETRY_ORDINAL) as byte[];
                if (bytesPacket != null)
                {
                    geom = Geometry.CreateFromEsriShape(bytesPacket);
                }
            }

            // Only the SpatialFeature constructor is guarded. Failures while parsing the columns
            // above still propagate to the caller.
            try
            {
                var part = new SpatialFeature(partType, new Key(partID, partClientId), geom);
                return part;
            }
            catch (Exception exc)
            {
                ErrorLogger.ErrorFormatted(string.Format(@"Failed to retrieve part from database: PartType:{0}, PartTypeCatalogId:{1}, GeometryType:{2}, PartId:{3}, ClientId:{4}"
                    , partTypeName, partTypeCatalogID, geomType, partID, partClientId));

                ErrorLogger.Error(geom != null ? geom.ToString() : @"No geometry");
                ErrorLogger.Error(exc.Message, exc);
            }

            // Callers must handle null, which is returned when the part cannot be built and after
            // the error has been logged.
            return null;
        }
    }
}
