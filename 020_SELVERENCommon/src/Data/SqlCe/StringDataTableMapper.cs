/*
 * Reads and writes rows of the StringData table by fixed column positions and supplies the
 * statements that create the table. Reads go through DbDataHandler, so database nulls become
 * defaults.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Collections;
using SELVEREN.Common.Data;

namespace SELVEREN.Common.Data.SqlCe
{
    public class StringDataTableMapper
    {
        public static readonly string TableName = "StringData";
        public static readonly string PrimaryKey = "PK_StringData_Id";

        /// <summary>
        /// These ordinals must match the column order in the CREATE TABLE statement below: Id,
        /// Data, NextId.
        /// </summary>
        private const int IdOrdinal = 0;
        private const int DataOrdinal = 1;
        private const int NextIdOrdinal = 2;

        private readonly DbDataHandler _handler = new DbDataHandler();

        public string GetStringData(IDataRecord record)
        {
            return _handler.GetString(DataOrdinal, record);
        }

        /// <summary>
        /// Sets only Data and NextId; Id is an IDENTITY column and is left to the database. A null
        /// nextId is written through SetValue as null.
        /// </summary>
        public void FillRecord(ISettableRecord record, string value, Int32? nextId)
        {
            record.SetString(DataOrdinal, value);
            if (!nextId.HasValue)
            {
                record.SetValue(NextIdOrdinal, null);
            }
            else
            {
                record.SetInt32(NextIdOrdinal, nextId.Value);
            }
        }

        public Int32? GetNextId(IDataReader record)
        {
            return _handler.GetNullableInt32(NextIdOrdinal, record);
        }

        public int GetId(IDataRecord record)
        {
            return _handler.GetInt32(IdOrdinal, record);
        }

        public static IList<string> GetTableSchema()
        {
            var list = new List<string>();
            // Run the statements in list order: the constraint in the second needs the table from
            // the first, and its name matches PrimaryKey.
            list.Add("CREATE TABLE [StringData] ([Id] integer IDENTITY NOT NULL, [Data] nvarchar(200) NULL, [NextId] integer NULL);");
            list.Add("ALTER TABLE [StringData] ADD CONSTRAINT [PK_StringData_Id] PRIMARY KEY ([Id]);");

            return list;
        }
    }
}
