/*
 * Defines the DeletedFeatures table and the column order used to write and read its rows. Each row
 * is keyed by the pair Id and ClientId, and that pair must also exist in Parts, because the
 * foreign key cascades deletes and updates from Parts.
 */
using System.Collections.Generic;
using System.Data;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public static class DeletedFeaturesTableMapper
    {
        public const string TableName = "DeletedFeatures";
        public const string PrimaryKey = "PK_" + TableName;

        /// <summary>
        /// The statements must run in this order, because the table has to exist before its primary
        /// key and foreign key constraints can be added.
        /// </summary>
        public static IList<string> GetTableSchema()
        {
            return new List<string>
                       {
                           "CREATE TABLE [" + TableName + "] ([Id] "
                           + "int" + " NOT NULL, " +
                           "[ClientId] " + "uniqueidentifier" + " NOT NULL);",
                           "ALTER TABLE [" + TableName + "] ADD CONSTRAINT [" + PrimaryKey + "] PRIMARY KEY ([Id],[ClientId]);",
                           "ALTER TABLE [" + TableName + "] ADD CONSTRAINT [FK_" + TableName +
                           "_Parts] FOREIGN KEY ([Id],[ClientId]) REFERENCES [" +
                           "Parts" + "]([Id],[ClientId]) ON DELETE CASCADE ON UPDATE CASCADE;"
                       };
        }

        /// <summary>
        /// Ordinal 0 is Id and ordinal 1 is ClientId, which matches the CREATE TABLE column order;
        /// GetKey reads them back at the same ordinals.
        /// </summary>
        public static void AddFeature(ISettableRecord record, Key key)
        {
            record.SetInt32(0, key.Id);
            record.SetGuid(1, key.ClientId);
        }

        public static Key GetKey(IDataRecord record)
        {
            return new Key(record.GetInt32(0), record.GetGuid(1));
        }
    }
}
