/*
 * Copies catalog metadata between CatalogInfo objects and SQL Server Compact rows by fixed column
 * ordinals. The two Fill overloads write the name, creator and id into either an updatable record
 * or a positioned result set, and GetCatalogInfo reads the columns back into a new CatalogInfo.
 * CreationDate is written and read only when the row's schema reports a column of that name, so
 * tables without that column are still handled.
 */
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Features.Catalog;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    public class SqlCeCatalogInfoConverter
    {
        /// <summary>
        /// The ordinals encode the catalog table's column order: last-edited date, id, name,
        /// creator, last editor, then creation date. If the table layout changes, these constants
        /// must change with it.
        /// </summary>
        private const int LAST_EDITED_DATE_ORDINAL = 0;
        private const int CREATED_BY_ORDINAL = 3;
        private const int ID_ORDINAL = 1;
        private const int LAST_EDITED_BY_ORDINAL = 4;
        private const int NAME_ORDINAL = 2;
        private const int CREATION_DATE_ORDINAL = 5;

        /// <summary>
        /// Neither Fill overload writes the last-edited columns, so those columns are not set by
        /// this converter.
        /// </summary>
        public void Fill(SqlCeUpdatableRecord record, CatalogInfo catalogInfo)
        {
            record[NAME_ORDINAL] = catalogInfo.Name;
            record[CREATED_BY_ORDINAL] = catalogInfo.CreatedBy;
            record[ID_ORDINAL] = catalogInfo.Id;

            // A result of -1 is taken to mean there is no CreationDate column, and the creation
            // date is then skipped rather than written to ordinal 5.
            if (record.GetOrdinalSafe("CreationDate") != -1)
            {
                record.SetDateTimeSafe(CREATION_DATE_ORDINAL, catalogInfo.CreationDate);
            }
        }

        public void Fill(SqlCeResultSet resultSet, CatalogInfo catalogInfo)
        {
            resultSet.SetString(NAME_ORDINAL, catalogInfo.Name);
            resultSet.SetString(CREATED_BY_ORDINAL, catalogInfo.CreatedBy);
            resultSet.SetGuid(ID_ORDINAL, catalogInfo.Id);

            if (resultSet.GetOrdinalSafe("CreationDate") != -1)
            {
                resultSet.SetDateTimeSafe(CREATION_DATE_ORDINAL, catalogInfo.CreationDate);
            }
        }

        /// <summary>
        /// The id is parsed first because CatalogInfo takes it in its constructor, and every other
        /// column goes through SqlCeAttributeParser. When there is no CreationDate column,
        /// CreationDate keeps whatever value the constructor gave it.
        /// </summary>
        public CatalogInfo GetCatalogInfo(SqlCeResultSet resultSet)
        {
            var catalogInfo = new CatalogInfo(
                SqlCeAttributeParser.GetGuidFromAttribute(resultSet[ID_ORDINAL]))
                                  {
                                      Name = SqlCeAttributeParser.GetStringFromAttribute(resultSet[NAME_ORDINAL]),
                                      CreatedBy = SqlCeAttributeParser.GetStringFromAttribute(resultSet[CREATED_BY_ORDINAL]),
                                      LastEditedBy = SqlCeAttributeParser.GetStringFromAttribute(resultSet[LAST_EDITED_BY_ORDINAL]),
                                      LastEditedDate =
                                          SqlCeAttributeParser.GetDateTimeFromAttribute(resultSet[LAST_EDITED_DATE_ORDINAL])
                                  };

            if (resultSet.GetOrdinalSafe("CreationDate") != -1)
            {
                catalogInfo.CreationDate =
                    SqlCeAttributeParser.GetDateTimeFromAttribute(resultSet[CREATION_DATE_ORDINAL]);
            }

            return catalogInfo;
        }
    }
}
