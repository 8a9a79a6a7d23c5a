using System;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    /// <summary>
    /// Used to guarantee that the correct number and types of objects are in saved catalog information.
    /// </summary>
    public class SqlCeCatalogInfoConverter
    {
        /// <summary>
        /// These ordinals must match the Catalogs column order; they are listed out of order, so
        /// check the value, not the position.
        /// </summary>
        private const int LAST_EDITED_DATE_ORDINAL = 0;
        private const int CREATED_BY_ORDINAL = 3;
        private const int ID_ORDINAL = 1;
        private const int LAST_EDITED_BY_ORDINAL = 4;
        private const int NAME_ORDINAL = 2;
        private const int CREATION_DATE_ORDINAL = 5;

        /// <summary>
        /// Fills all catalog info attributes in a SqlCeUpdatableRecord.
        /// </summary>
        /// <param name="record">The record to fill.</param>
        /// <param name="catalogInfo">Catalog info to use to fill the record.</param>
        public void Fill( SqlCeUpdatableRecord record, CatalogInfo catalogInfo )
        {
            // Last-edited fields are not filled here, so they are left to the caller or the
            // database.
            record[NAME_ORDINAL] = catalogInfo.Name;
            record[CREATED_BY_ORDINAL] = catalogInfo.CreatedBy;
            record[ID_ORDINAL] = catalogInfo.Id;

            // CreationDate is written only when the column exists, so older catalog tables without
            // it can still be filled.
            if ( record.GetOrdinalSafe( "CreationDate" ) != -1 )
                record.SetDateTimeSafe( CREATION_DATE_ORDINAL, catalogInfo.CreationDate );
        }

        /// <summary>
        /// Fills a Catalogs SqlCeResultSet record with a set of catalog info attributes.
        /// </summary>
        /// <param name="resultSet">The result set to fill in.</param>
        /// <param name="catalogInfo">Catalog info to use to fill the result set.</param>
        public void Fill( SqlCeResultSet resultSet, CatalogInfo catalogInfo )
        {
            resultSet.SetString( NAME_ORDINAL, catalogInfo.Name );
            resultSet.SetString( CREATED_BY_ORDINAL, catalogInfo.CreatedBy );
            resultSet.SetGuid( ID_ORDINAL, catalogInfo.Id );

            if ( resultSet.GetOrdinalSafe( "CreationDate" ) != -1 )
                resultSet.SetDateTimeSafe( CREATION_DATE_ORDINAL, catalogInfo.CreationDate );
        }

        /// <summary>
        /// Reads catalog info from a result set and returns a CatalogInfo object.
        /// </summary>
        /// <param name="resultSet">The result set containing catalog info.</param>
        public CatalogInfo GetCatalogInfo( SqlCeResultSet resultSet )
        {
            // Last-edited values are read even though Fill never writes them; CreationDate is read
            // only when the column exists.
            Guid catalogId = SqlCeAttributeParser.GetGuidFromAttribute( resultSet[ID_ORDINAL] );
            var result = new CatalogInfo( catalogId )
                             {
                                 Name = SqlCeAttributeParser.GetStringFromAttribute( resultSet[NAME_ORDINAL] ),
                                 CreatedBy = SqlCeAttributeParser.GetStringFromAttribute( resultSet[CREATED_BY_ORDINAL] ),
                                 LastEditedBy = SqlCeAttributeParser.GetStringFromAttribute( resultSet[LAST_EDITED_BY_ORDINAL] ),
                                 LastEditedDate = SqlCeAttributeParser.GetDateTimeFromAttribute( resultSet[LAST_EDITED_DATE_ORDINAL] ),
                             };

            if ( resultSet.GetOrdinalSafe( "CreationDate" ) != -1 )
                result.CreationDate = SqlCeAttributeParser.GetDateTimeFromAttribute( resultSet[CREATION_DATE_ORDINAL] );

            return result;
        }
    }
}
