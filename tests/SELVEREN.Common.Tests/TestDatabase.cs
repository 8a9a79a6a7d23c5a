/*
 * Provides a throwaway SQL Compact database for tests, built by SqlCeDatabaseCreator from the
 * Schema script, then opened and stamped with version 1.0 by Create. Versions live in the single
 * DatabaseInfo row. WriteVersion updates or inserts that row through table-direct access, and the
 * two version getters read it back with plain SQL, yielding null when the row or table is missing.
 * AddPart and AddTag write Parts and Tags rows through updatable records inside transactions,
 * while PartNames and Count read with text commands. NewFile hands out a fresh folder per call,
 * which other tests also borrow as scratch space.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using Xunit;

// Mono 6.8 crashed now and then (SIGSEGV in g_str_hash, as a test method started) while test classes ran side by side.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SELVEREN.Common.Tests
{
    /// <summary>
    /// A database built on SqlCeDatabase the way the program's storages are: versions in
    /// DatabaseInfo, table-direct access to a Parts table with an identity and a Tags table.
    /// </summary>
    public sealed class TestDatabase : SqlCeDatabase
    {
        /// <summary>
        /// Create cuts this script at each GO with Regex.Split, so the pieces keep their
        /// surrounding line breaks and a whitespace-only piece follows the last GO. A Tags row
        /// points at a Parts row by the (Id, ClientId) pair, and the cascade rules delete or rekey
        /// it along with that part.
        /// </summary>
        public const string Schema = @"
CREATE TABLE [DatabaseInfo] ([MajorVersion] int NOT NULL, [MinorVersion] int NOT NULL, [ProvisionedMajorVersion] int NOT NULL, [ProvisionedMinorVersion] int NOT NULL)
GO
CREATE TABLE [Parts] ([Id] int IDENTITY (1,1) NOT NULL, [ClientId] uniqueidentifier NOT NULL, [Name] nvarchar(100) NULL, [Created] datetime NULL)
GO
ALTER TABLE [Parts] ADD CONSTRAINT [PK_Parts] PRIMARY KEY ([Id],[ClientId])
GO
CREATE TABLE [Tags] ([PartId] int NOT NULL, [PartClientId] uniqueidentifier NOT NULL, [Name] nvarchar(50) NOT NULL, [Value] float NULL)
GO
ALTER TABLE [Tags] ADD CONSTRAINT [PK_Tags] PRIMARY KEY ([PartId],[PartClientId],[Name])
GO
ALTER TABLE [Tags] ADD CONSTRAINT [FK_Tags_Parts] FOREIGN KEY ([PartId],[PartClientId]) REFERENCES [Parts]([Id],[ClientId]) ON DELETE CASCADE ON UPDATE CASCADE
GO
";

        public TestDatabase(string fileName) : base(fileName)
        {
        }

        /// <summary>
        /// Handed out unchanged by GetAvailableUpdates, so it stays null until a test assigns it.
        /// </summary>
        public SchemaUpdateList Updates { get; set; }

        public static string NewFile()
        {
            // A new GUID folder per call keeps different tests' files apart. The folder is created
            // here but the file is not, and nothing here deletes either.
            var directory = Path.Combine(Path.GetTempPath(), "selveren-common-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(directory);
            return Path.Combine(directory, "test.sdf");
        }

        /// <summary>
        /// Creates the file the way the program creates its databases and opens it.
        /// </summary>
        public static TestDatabase Create()
        {
            var database = new SqlCeDatabaseCreator().CreateDatabase<TestDatabase>(NewFile(), Regex.Split(Schema, "GO"));
            // The pool is opened and then version 1.0 is stamped. A database from Create therefore
            // reads back 1.0 as its version and, from the freshly inserted row, 0.0 as its
            // provisioned version.
            database.OpenConnectionPool();
            database.WriteVersion(new SchemaVersion(1, 0));
            return database;
        }

        /// <summary>
        /// DatabaseInfo is kept to one row. If a row exists, only columns 0 and 1 (MajorVersion,
        /// MinorVersion) change; otherwise a row is inserted with the provisioned columns 2 and 3
        /// set to 0. Example: on a fresh file WriteVersion(1.0) inserts 1,0,0,0, and a later
        /// WriteVersion(1.2) turns that row into 1,2,0,0.
        /// </summary>
        public void WriteVersion(SchemaVersion schemaVersion)
        {
            ExecuteInTransaction(() =>
            {
                using (var command = GetTableDirectCommand())
                using (var resultSet = GetResultSetForTable(command, "DatabaseInfo"))
                {
                    if (resultSet.Read())
                    {
                        resultSet.SetInt32(0, schemaVersion.Major);
                        resultSet.SetInt32(1, schemaVersion.Minor);
                    }
                    else
                    {
                        var record = GetUpdatableRecord(resultSet);
                        record.SetInt32(0, schemaVersion.Major);
                        record.SetInt32(1, schemaVersion.Minor);
                        record.SetInt32(2, 0);
                        record.SetInt32(3, 0);
                        InsertUpdatableRecord(resultSet, record);
                    }
                    UpdateResultSet(resultSet, false);
                }
            });
        }

        protected override void SetSchemaVersion(SchemaVersion schemaVersion)
        {
            WriteVersion(schemaVersion);
        }

        public override SchemaVersion GetSchemaVersion()
        {
            return ReadVersion("SELECT MajorVersion, MinorVersion FROM DatabaseInfo;");
        }

        public override SchemaVersion GetProvisionedSchemaVersion()
        {
            return ReadVersion("SELECT ProvisionedMajorVersion, ProvisionedMinorVersion FROM DatabaseInfo;");
        }

        /// <summary>
        /// This always throws, so the provisioned columns keep what WriteVersion inserted, which is
        /// 0.0 for a database made by Create.
        /// </summary>
        public override void SetProvisionedSchemaVersion(SchemaVersion schemaVersion)
        {
            throw new NotSupportedException();
        }

        protected override SchemaUpdateList GetAvailableUpdates()
        {
            return Updates;
        }

        /// <summary>
        /// Shared by both getters. The first row's two int columns become a SchemaVersion, and no
        /// row yields null. A missing DatabaseInfo table is caught and also reported as null, so
        /// such a file reads as unversioned instead of failing.
        /// </summary>
        private SchemaVersion ReadVersion(string sql)
        {
            try
            {
                using (var command = GetTextCommand())
                {
                    command.CommandText = sql;
                    using (var reader = GetReaderForSqlCommand(command))
                    {
                        return reader.Read() ? new SchemaVersion(reader.GetInt32(0), reader.GetInt32(1)) : null;
                    }
                }
            }
            catch (DatabaseTableDoesNotExistException)
            {
                return null;
            }
        }

        /// <summary>
        /// Adds a part through an updatable record and returns its generated key.
        /// </summary>
        public Tuple<int, Guid> AddPart(string name)
        {
            // Assigned inside the transaction lambda, because the generated Id is known only after
            // the insert.
            Tuple<int, Guid> key = null;
            ExecuteInTransaction(() =>
            {
                using (var command = GetTableDirectCommand())
                using (var resultSet = GetResultSetForTable(command, "Parts"))
                {
                    // Column 0, the IDENTITY Id, is left unset so the database generates it.
                    // ClientId is a fresh GUID on each call.
                    var record = GetUpdatableRecord(resultSet);
                    var clientId = Guid.NewGuid();
                    record.SetGuid(1, clientId);
                    record.SetString(2, name);
                    record.SetDateTime(3, new DateTime(2020, 5, 17, 8, 30, 0));
                    InsertUpdatableRecord(resultSet, record);
                    // The result set is updated before Id is read back from it. On a fresh table
                    // the first part gets Id 1, giving (1, clientId), the pair AddTag expects.
                    UpdateResultSet(resultSet);
                    key = Tuple.Create((int)resultSet["Id"], clientId);
                }
            });
            return key;
        }

        /// <summary>
        /// part has to be a key from AddPart. The foreign key rejects a pair with no Parts row, and
        /// the primary key rejects a second tag of the same name on the same part.
        /// </summary>
        public void AddTag(Tuple<int, Guid> part, string name, double value)
        {
            ExecuteInTransaction(() =>
            {
                using (var command = GetTableDirectCommand())
                using (var resultSet = GetResultSetForTable(command, "Tags"))
                {
                    var record = GetUpdatableRecord(resultSet);
                    record.SetInt32(0, part.Item1);
                    record.SetGuid(1, part.Item2);
                    record.SetString(2, name);
                    record.SetDouble(3, value);
                    InsertUpdatableRecord(resultSet, record);
                }
            });
        }

        public List<string> PartNames()
        {
            var names = new List<string>();
            using (var command = GetTextCommand())
            {
                // Ordering by the identity Id gives insertion order, since Id starts at 1 and
                // grows by 1.
                command.CommandText = "SELECT Name FROM Parts ORDER BY Id";
                using (var reader = GetReaderForSqlCommand(command))
                {
                    while (reader.Read())
                    {
                        names.Add(reader.GetString(0));
                    }
                }
            }
            return names;
        }

        public int Count(string table)
        {
            using (var command = GetTextCommand())
            {
                // Expects a bare table name such as Parts or Tags, pasted into the SQL as is. The
                // unboxing cast needs COUNT(*) to come back as an Int32.
                command.CommandText = "SELECT COUNT(*) FROM " + table;
                return (int)command.ExecuteScalar();
            }
        }
    }
}
