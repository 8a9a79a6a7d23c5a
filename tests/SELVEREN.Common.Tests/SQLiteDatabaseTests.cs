/*
 * Exercises SQLiteDatabase against a real file through FileDatabase, a small subclass that stubs
 * out the schema-version members and adds counting and inserting on one Items table. The single
 * test loads the schema and then opens the connection pool. It then checks table detection, commit
 * and rollback through ExecuteInTransaction, and Compact followed by ClearTable.
 */
using System;
using System.IO;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SQLite;
using Xunit;

namespace SELVEREN.Common.Tests
{
    public class SQLiteDatabaseTests
    {
        /// <summary>
        /// The version members are stubbed. No updates are offered, versions read as null, setting
        /// the schema version does nothing, and setting the provisioned version throws.
        /// </summary>
        private sealed class FileDatabase : SQLiteDatabase
        {
            public FileDatabase(string fileName) : base(fileName)
            {
            }

            public override void SetProvisionedSchemaVersion(SchemaVersion schemaVersion) { throw new NotSupportedException(); }
            public override SchemaVersion GetProvisionedSchemaVersion() { return null; }
            public override SchemaVersion GetSchemaVersion() { return null; }
            protected override SchemaUpdateList GetAvailableUpdates() { return null; }
            protected override void SetSchemaVersion(SchemaVersion schemaVersion) { }

            public long Count()
            {
                using (var command = GetTextCommand())
                {
                    command.CommandText = "SELECT COUNT(*) FROM Items";
                    // Convert.ToInt64 accepts whichever numeric type the provider boxes for
                    // COUNT(*), where an unboxing cast would need the exact type.
                    return Convert.ToInt64(command.ExecuteScalar());
                }
            }

            public void Insert(string name)
            {
                using (var command = GetTextCommand())
                {
                    command.CommandText = "INSERT INTO Items (Name) VALUES (@name)";
                    command.Parameters.AddWithValue("@name", name);
                    command.ExecuteNonQuery();
                }
            }
        }

        [Fact]
        public void SQLiteFileTakesSchemaTransactionsAndVacuum()
        {
            var file = TestDatabase.NewFile() + ".sqlite";
            // A zero-byte file exists before the database is constructed, so the schema goes into
            // an existing but empty file.
            File.WriteAllBytes(file, new byte[0]);
            using (var database = new FileDatabase(file))
            {
                // The whitespace-only second entry is passed along with the real statement, and
                // the test expects loading to succeed with it present.
                database.LoadSchema(new[] { "CREATE TABLE Items (Id INTEGER PRIMARY KEY, Name TEXT)", " " });
                database.OpenConnectionPool();
                Assert.True(database.HasTable("Items"));
                Assert.False(database.CanUpdate());

                database.ExecuteInTransaction(() => database.Insert("kept"));
                // The second transaction inserts and then throws. The exception has to reach the
                // caller, and the count of 1 below shows that only the first insert stayed.
                Assert.Throws<InvalidOperationException>(() => database.ExecuteInTransaction(() =>
                {
                    database.Insert("dropped");
                    throw new InvalidOperationException();
                }));
                Assert.Equal(1, database.Count());

                database.Compact();
                database.ClearTable("Items");
                Assert.Equal(0, database.Count());
            }
            File.Delete(file);
        }
    }
}
