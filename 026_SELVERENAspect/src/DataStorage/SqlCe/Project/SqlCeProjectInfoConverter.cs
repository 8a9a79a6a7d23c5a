/*
 * Copies ProjectInfo values to and from SQL CE rows by fixed column position, so the table's
 * columns must appear in the order the ordinal constants give. Optional columns are detected by
 * name with GetOrdinalSafe, which the code treats as returning -1 when a column is absent.
 */
using System;
using System.Data.SqlServerCe;
using SELVEREN.Aspect.Projects;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeProjectInfoConverter
    {
        /// <summary>
        /// Column positions: Name 0, Location 1, CreatedBy 2, LastEditedBy 3, LastEditedDate 4,
        /// ProjectId 5, JobNumber 6, Notes 7, CreationDate 8.
        /// </summary>
        private const int CreatedByOrdinal = 2;
        private const int CreationDateOrdinal = 8;
        private const int JobNumberOrdinal = 6;
        private const int LastEditedByOrdinal = 3;
        private const int LastEditedDateOrdinal = 4;
        private const int LocationOrdinal = 1;
        private const int NameOrdinal = 0;
        private const int NotesOrdinal = 7;
        private const int ProjectIdOrdinal = 5;

        /// <summary>
        /// Neither Fill overload writes ordinals 3 and 4, so LastEditedBy and LastEditedDate are
        /// only read back by GetProjectInfo. CreationDate is written only when the row has a column
        /// of that name.
        /// </summary>
        public void Fill(SqlCeUpdatableRecord record, ProjectInfo projectInfo)
        {
            record[NameOrdinal] = projectInfo.Name;
            record[LocationOrdinal] = projectInfo.Location;
            record[CreatedByOrdinal] = projectInfo.CreatedBy;
            record[ProjectIdOrdinal] = projectInfo.Id;
            record[JobNumberOrdinal] = projectInfo.JobNumber;
            record[NotesOrdinal] = projectInfo.Notes;

            if (record.GetOrdinalSafe("CreationDate") != -1)
                record.SetDateTimeSafe(CreationDateOrdinal, projectInfo.CreationDate);
        }

        public void Fill(SqlCeResultSet resultSet, ProjectInfo projectInfo)
        {
            resultSet.SetString(NameOrdinal, projectInfo.Name);
            resultSet.SetString(LocationOrdinal, projectInfo.Location);
            resultSet.SetString(CreatedByOrdinal, projectInfo.CreatedBy);
            resultSet.SetGuid(ProjectIdOrdinal, projectInfo.Id);
            // An empty or null JobNumber or Notes is stored as null, so a project whose Notes is
            // "" is saved with no value in column 7.
            resultSet.SetValue(JobNumberOrdinal,
                               (string.IsNullOrEmpty(projectInfo.JobNumber)) ? null : projectInfo.JobNumber);
            resultSet.SetValue(NotesOrdinal, (string.IsNullOrEmpty(projectInfo.Notes)) ? null : projectInfo.Notes);

            if (resultSet.GetOrdinalSafe("CreationDate") != -1)
                resultSet.SetDateTimeSafe(CreationDateOrdinal, projectInfo.CreationDate);
        }

        /// <summary>
        /// Builds the ProjectInfo around the Guid from column 5, then fills the string and date
        /// columns that are always read through SqlCeAttributeParser.
        /// </summary>
        public ProjectInfo GetProjectInfo(SqlCeResultSet resultSet)
        {
            Guid projectId = SqlCeAttributeParser.GetGuidFromAttribute(resultSet[ProjectIdOrdinal]);
            var info = new ProjectInfo(projectId)
            {
                Name = SqlCeAttributeParser.GetStringFromAttribute(resultSet[NameOrdinal]),
                Location = SqlCeAttributeParser.GetStringFromAttribute(resultSet[LocationOrdinal]),
                CreatedBy = SqlCeAttributeParser.GetStringFromAttribute(resultSet[CreatedByOrdinal]),
                LastEditedBy = SqlCeAttributeParser.GetStringFromAttribute(resultSet[LastEditedByOrdinal]),
                LastEditedDate = SqlCeAttributeParser.GetDateTimeFromAttribute(resultSet[LastEditedDateOrdinal])
            };

            // JobNumber, Notes and CreationDate are read only when the result set has those
            // columns by name; otherwise the ProjectInfo keeps its defaults for them.
            if (resultSet.GetOrdinalSafe("JobNumber") != -1)
                info.JobNumber = SqlCeAttributeParser.GetStringFromAttribute(resultSet[JobNumberOrdinal]);

            if (resultSet.GetOrdinalSafe("Notes") != -1)
                info.Notes = SqlCeAttributeParser.GetStringFromAttribute(resultSet[NotesOrdinal]);

            if (resultSet.GetOrdinalSafe("CreationDate") != -1)
                info.CreationDate = SqlCeAttributeParser.GetDateTimeFromAttribute(resultSet[CreationDateOrdinal]);

            return info;
        }
    }
}
