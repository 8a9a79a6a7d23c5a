namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    using System.Data.SqlServerCe;

    using SELVEREN.Aspect.Projects;

    /// <summary>
    /// The SQL Ce project info converter.
    /// </summary>
    public class SqlCeProjectInfoConverter
    {
        /// <summary>
        /// The created by ordinal.
        /// </summary>
        private const int CREATED_BY_ORDINAL = 2;

        /// <summary>
        /// The creation date ordinal.
        /// </summary>
        private const int CREATION_DATE_ORDINAL = 8;

        /// <summary>
        /// The job number ordinal.
        /// </summary>
        private const int JOB_NUMBER_ORDINAL = 6;

        /// <summary>
        /// The last edited by ordinal.
        /// </summary>
        private const int LAST_EDITED_BY_ORDINAL = 3;

        /// <summary>
        /// The last edited date ordinal.
        /// </summary>
        private const int LAST_EDITED_DATE_ORDINAL = 4;

        /// <summary>
        /// The location ordinal.
        /// </summary>
        private const int LOCATION_ORDINAL = 1;

        /// <summary>
        /// The name ordinal.
        /// </summary>
        private const int NAME_ORDINAL = 0;

        /// <summary>
        /// The notes ordinal.
        /// </summary>
        private const int NOTES_ORDINAL = 7;

        /// <summary>
        /// The project id ordinal.
        /// </summary>
        private const int PROJECT_ID_ORDINAL = 5;

        /// <summary>
        /// The fill.
        /// </summary>
        /// <param name="record">The record.</param>
        /// <param name="projectInfo">The project info.</param>
        public void Fill(SqlCeUpdatableRecord record, ProjectInfo projectInfo)
        {
            // Column positions are fixed ordinals, so this only works while the table keeps the
            // column order given by the constants above: Name 0, Location 1, CreatedBy 2,
            // LastEditedBy 3, LastEditedDate 4, Id 5, JobNumber 6, Notes 7, CreationDate 8.
            record[NAME_ORDINAL] = projectInfo.Name;
            record[LOCATION_ORDINAL] = projectInfo.Location;
            record[CREATED_BY_ORDINAL] = projectInfo.CreatedBy;
            record[PROJECT_ID_ORDINAL] = projectInfo.Id;
                // The updatable-record path writes JobNumber and Notes as given, whereas the
                // result-set overload below turns empty strings into null.
                record[JOB_NUMBER_ORDINAL] = projectInfo.JobNumber;
            record[NOTES_ORDINAL] = projectInfo.Notes;

            // CreationDate is only written when the record has that column, so tables without it
            // can still be filled; the lookup is by name but the write uses ordinal 8.
            if (record.GetOrdinalSafe("CreationDate") != -1)
            {
                    record.SetDateTimeSafe(CREATION_DATE_ORDINAL, projectInfo.CreationDate);
            }
            
        }

        /// <summary>
        /// The fill.
        /// </summary>
        /// <param name="resultSet">The result set.</param>
        /// <param name="projectInfo">The project info.</param>
        public void Fill(SqlCeResultSet resultSet, ProjectInfo projectInfo)
        {
            // LastEditedBy and LastEditedDate are never written here; they are only read back in
            // GetProjectInfo.
            resultSet.SetString(NAME_ORDINAL, projectInfo.Name);
            resultSet.SetString(LOCATION_ORDINAL, projectInfo.Location);
            resultSet.SetString(CREATED_BY_ORDINAL, projectInfo.CreatedBy);
            resultSet.SetGuid(PROJECT_ID_ORDINAL, projectInfo.Id);
                // An empty or null JobNumber or Notes is stored as null rather than as an empty
                // string.
                resultSet.SetValue(JOB_NUMBER_ORDINAL, string.IsNullOrEmpty(projectInfo.JobNumber) ? null : projectInfo.JobNumber);
            resultSet.SetValue(NOTES_ORDINAL, string.IsNullOrEmpty(projectInfo.Notes) ? null : projectInfo.Notes);

            if (resultSet.GetOrdinalSafe("CreationDate") != -1)
            {
                    resultSet.SetDateTimeSafe(CREATION_DATE_ORDINAL, projectInfo.CreationDate);
            }
        }

        /// <summary>
        /// The get project info.
        /// </summary>
        /// <param name="resultSet">The result set.</param>
        /// <returns>The get project info.</returns>
        public ProjectInfo GetProjectInfo(SqlCeResultSet resultSet)
        {
            // The id is read first because ProjectInfo takes it through its constructor rather
            // than as a settable property.
            var id = SqlCeAttributeParser.GetGuidFromAttribute(resultSet[PROJECT_ID_ORDINAL]);
            var info = new ProjectInfo(id)
                       {
                           Name = SqlCeAttributeParser.GetStringFromAttribute(resultSet[NAME_ORDINAL]),
                           Location = SqlCeAttributeParser.GetStringFromAttribute(resultSet[LOCATION_ORDINAL]),
                           CreatedBy = SqlCeAttributeParser.GetStringFromAttribute(resultSet[CREATED_BY_ORDINAL]),
                           LastEditedBy = SqlCeAttributeParser.GetStringFromAttribute(resultSet[LAST_EDITED_BY_ORDINAL]),
                           LastEditedDate = SqlCeAttributeParser.GetDateTimeFromAttribute(resultSet[LAST_EDITED_DATE_ORDINAL]),
                       };

            // JobNumber, Notes and CreationDate are each read only if the result set has a column
            // of that name; otherwise the property keeps whatever ProjectInfo sets by default.
            if (resultSet.GetOrdinalSafe("JobNumber") != -1)
            {
                info.JobNumber = SqlCeAttributeParser.GetStringFromAttribute(resultSet[JOB_NUMBER_ORDINAL]);
            }

            if (resultSet.GetOrdinalSafe("Notes") != -1)
            {
                info.Notes = SqlCeAttributeParser.GetStringFromAttribute(resultSet[NOTES_ORDINAL]);
            }

            if (resultSet.GetOrdinalSafe("CreationDate") != -1)
            {
                info.CreationDate = SqlCeAttributeParser.GetDateTimeFromAttribute(resultSet[CREATION_DATE_ORDINAL]);
            }

            return info;
        }
    }
}
