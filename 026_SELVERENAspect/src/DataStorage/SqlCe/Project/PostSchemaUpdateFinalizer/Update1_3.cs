/*
 * Moves part labels out of the generic tag tables into the Labels table after a schema update, and
 * acts only on a SqlCeDatabase. It first reads every part key from Parts and closes that result
 * set. For each key it then reads the Label value from StringDataTags and deletes the matching
 * Label row from DataTags. Finally it inserts one Labels row per collected label and calls
 * UpdateResultSet once.
 */
using System.Collections.Generic;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project.PostSchemaUpdateFinalizer
{
    public class Update1_3 : IPostSchemaUpdateFinalizer
    {
        public void FinalizeSchemaUpdate(Database database)
        {
            var sqlCeDatabase = database as SqlCeDatabase;
            // A database of any other type gets no migration, and the method returns without
            // making changes.
            if (sqlCeDatabase == null)
            {
                return;
            }

            var parts = new List<Key>();
            using (var parentCommand = sqlCeDatabase.GetCommand())
            {
                using (var resultSet = sqlCeDatabase.GetResultSetForTable(parentCommand, "Parts"))
                {
                    while (resultSet.Read())
                    {
                        // Column 0 is read as the integer id and column 1 as the client Guid of
                        // each part.
                        int id = resultSet.GetInt32(0);
                        var clientId = resultSet.GetGuid(1);
                        parts.Add(new Key(id, clientId));
                    }
                }
            }

            var labelMap = new Dictionary<Key, string>();
            const string attributeName = "Label";
            foreach (var part in parts)
            {
                using (var resultSetCommand = sqlCeDatabase.GetCommand())
                {
                    using (
                        var resultSet = sqlCeDatabase.GetMatchingResultSet(resultSetCommand, "StringDataTags",
                                                                            "PK_StringDataTags",
                                                                            attributeName, part.Id, part.ClientId))
                    {
                        // Only the first matching tag is used, and a part without a string Label
                        // tag gets no map entry. Dictionary.Add would throw if two parts gave
                        // equal keys.
                        if (resultSet.Read())
                        {
                            string label = resultSet.GetString(0);
                            labelMap.Add(part, label);
                        }
                    }
                }

                // This DataTags deletion does not depend on the StringDataTags lookup above, so it
                // runs whether or not a label was found, and it removes only the first matching
                // row.
                using (var resultSetCommand = sqlCeDatabase.GetCommand())
                {
                    using (
                        var resultSet = sqlCeDatabase.GetMatchingResultSet(resultSetCommand, "DataTags", "PK_DataTags",
                                                                            attributeName, part.Id, part.ClientId))
                    {
                        if (resultSet.Read())
                        {
                            sqlCeDatabase.DeleteRecord(resultSet, false);
                        }
                    }
                }
            }

            // If no labels were collected, the Labels table is never opened.
            if (labelMap.Count == 0)
            {
                return;
            }

            using (var parentCommand = sqlCeDatabase.GetCommand())
            {
                using (var resultSet = sqlCeDatabase.GetResultSetForTable(parentCommand, "Labels"))
                {
                    foreach (var labelPair in labelMap)
                    {
                        // Columns 0, 1 and 2 of Labels receive the id, the client id and the label
                        // text. Each record is inserted into the open result set, and
                        // UpdateResultSet is called once after the loop.
                        var resultSetRecord = sqlCeDatabase.GetUpdatableRecord(resultSet);
                        resultSetRecord.SetInt32(0, labelPair.Key.Id);
                        resultSetRecord.SetGuid(1, labelPair.Key.ClientId);
                        resultSetRecord.SetString(2, labelPair.Value);
                        sqlCeDatabase.InsertUpdatableRecord(resultSet, resultSetRecord);

                    }

                    sqlCeDatabase.UpdateResultSet(resultSet);
                }
            }
        }
    }
}
