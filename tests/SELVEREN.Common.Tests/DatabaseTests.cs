/*
 * Exercises the SQL Server Compact database layer: creating and opening files, settings, schema
 * updates with their finalizers, transactions, table-direct result sets, typed errors for key
 * violations, identity insert and compaction. Most tests make a fresh database with
 * TestDatabase.Create inside a using block. The failing-update test keeps it outside one, because
 * Update itself disposes the database when a step fails. Updates are set by assigning Updates, and
 * then Update walks the steps from the stored version, running each step's script and finalizer
 * and storing each reached version.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlServerCe;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Errors;
using Xunit;

namespace SELVEREN.Common.Tests
{
    public class DatabaseTests
    {
        [Fact]
        public void CreatedDatabaseOpensWithItsTablesVersionAndSettings()
        {
            using (var database = TestDatabase.Create())
            {
                Assert.True(database.HasTable("Parts"));
                Assert.True(database.HasTable("Settings"));
                Assert.False(database.HasTable("Missing"));
                // A newly created database reports version 1.0, which is the starting point of
                // every update list here.
                Assert.Equal(new SchemaVersion(1, 0), database.GetProjectVersionInfo().ProjectVersion);

                // 453 characters, saved first and then replaced by a short text under the same
                // name.
                var longText = new string('x', 450) + "end";
                database.SaveSetting("Filter", longText, s => s);
                database.SaveSetting("Opacity", 0.25, d => d.ToString(System.Globalization.CultureInfo.InvariantCulture));
                database.SaveSetting("Filter", "short", s => s);
                Assert.Equal("short", database.GetSetting("Filter", s => s));
                Assert.Equal(0.25, database.GetSetting("Opacity", s => double.Parse(s, System.Globalization.CultureInfo.InvariantCulture)));
                // The assertion holds only when StringData has exactly two rows after the three
                // saves.
                Assert.Equal(1, database.Count("StringData") - 1);
                var converterCalled = false;
                // Reading a name that was never saved returns without calling the converter.
                database.GetSetting("Never", s => converterCalled = true);
                Assert.False(converterCalled);
            }
        }

        [Fact]
        public void CreatingOverAnExistingFileOrOpeningAMissingOneFails()
        {
            var file = TestDatabase.NewFile();
            var creator = new SqlCeDatabaseCreator();
            creator.CreateDatabase(file, new[] { "CREATE TABLE [A] ([Id] int NOT NULL)" });
            // A second create on the same file throws instead of overwriting it, even with no
            // scripts.
            Assert.Throws<DatabaseFileAlreadyExistsException>(() => creator.CreateDatabase(file, new string[0]));

            var missing = new TestDatabase(file + ".missing");
            // Opening a pool on a file that does not exist throws and leaves the pool closed.
            Assert.Throws<DatabaseFileNotFoundException>(() => missing.OpenConnectionPool());
            Assert.False(missing.IsConnectionPoolOpen);
        }

        [Fact]
        public void UpdateRunsEachStepAndItsFinalizerThenStoresTheVersion()
        {
            using (var database = TestDatabase.Create())
            {
                // One part is stored before the update so that the 1.2 finalizer has a row to
                // rename.
                database.AddPart("first");
                var finalizer = new RenamingFinalizer();
                var upgraded = false;
                database.UpgradeCompleted += (s, e) => upgraded = true;
                // Two steps lead from 1.0 to 1.2, and only the second carries a finalizer.
                database.Updates = new SchemaUpdateList
                {
                    SchemaUpdates = new List<SchemaUpdate>
                    {
                        new SchemaUpdate(new SchemaVersion(1, 0), new SchemaVersion(1, 1), "CREATE TABLE [Notes] ([Text] nvarchar(20) NULL)"),
                        new SchemaUpdate(new SchemaVersion(1, 1), new SchemaVersion(1, 2), "ALTER TABLE [Notes] ADD [Stamp] datetime NULL", finalizer),
                    }
                };

                // CanUpdate is true while the stored version, 1.0, is below the last step's
                // target.
                Assert.True(database.CanUpdate());
                database.Update();

                Assert.True(upgraded);
                // The finalizer receives the same database object Update ran on, and its rename of
                // every part is kept.
                Assert.Same(database, finalizer.Database);
                Assert.Equal(new SchemaVersion(1, 2), database.GetSchemaVersion());
                Assert.Equal(new[] { "renamed" }, database.PartNames());
                // At 1.2 no step remains, so CanUpdate turns false.
                Assert.False(database.CanUpdate());
            }
        }

        [Fact]
        public void UpdateSplitsOnlyAtGoLinesAndLeavesACurrentDatabaseAsItIs()
        {
            using (var database = TestDatabase.Create())
            {
                // The script holds two statements separated by GO lines. CATEGORY contains the
                // letters GO, so the split must happen only at lines holding GO alone and not
                // inside a word.
                database.Updates = new SchemaUpdateList
                {
                    SchemaUpdates = new List<SchemaUpdate>
                    {
                        new SchemaUpdate(new SchemaVersion(1, 0), new SchemaVersion(1, 1), "CREATE TABLE [CATEGORY] ([Text] nvarchar(20) NULL)\r\nGO\r\nALTER TABLE [CATEGORY] ADD [Stamp] datetime NULL\r\nGO\r\n"),
                    }
                };

                database.Update();
                Assert.True(database.HasTable("CATEGORY"));
                Assert.Equal(new SchemaVersion(1, 1), database.GetSchemaVersion());

                // A second Update at the current version changes nothing and leaves the database
                // open.
                database.Update();
                Assert.False(database.IsDisposed);
                Assert.Equal(new SchemaVersion(1, 1), database.GetSchemaVersion());
            }
        }

        [Fact]
        public void StoredDoubleSettingReadsBackUnderADecimalCommaCulture()
        {
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            try
            {
                // de-DE writes decimals with a comma, and the round trip of 0.25 must still match
                // under it.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
                using (var database = TestDatabase.Create())
                {
                    database.SaveSetting("Opacity", 0.25, SettingStubs.DoubleIn);
                    Assert.Equal(0.25, database.GetSetting("Opacity", SettingStubs.DoubleOut));
                }
            }
            finally
            {
                // Restored in finally so that later tests on this thread keep the original
                // culture.
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Fact]
        public void FailedUpdateKeepsTheLastCompletedVersionAndClosesTheDatabase()
        {
            // Not in a using block, because Update disposes the database when a step fails, and
            // the test checks that.
            var database = TestDatabase.Create();
            database.Updates = new SchemaUpdateList
            {
                SchemaUpdates = new List<SchemaUpdate>
                {
                    new SchemaUpdate(new SchemaVersion(1, 0), new SchemaVersion(1, 1), "CREATE TABLE [Notes] ([Text] nvarchar(20) NULL)"),
                    new SchemaUpdate(new SchemaVersion(1, 1), new SchemaVersion(1, 2), "CREATE TABLE [Notes] ([Text] nvarchar(20) NULL)"),
                }
            };

            // The second step repeats the first step's CREATE TABLE, so it fails after 1.1 has
            // been stored. The table error sits two levels down, inside the inner exception of the
            // update exception.
            var error = Assert.Throws<SqlCeSchemaUpdateException>(() => database.Update());
            Assert.IsType<DatabaseTableAlreadyExistsException>(error.InnerException.InnerException);
            Assert.True(database.IsDisposed);

            // A fresh object on the same file shows the version the first step stored, 1.1.
            using (var reopened = new TestDatabase(database.FileName))
            {
                reopened.OpenConnectionPool();
                Assert.Equal(new SchemaVersion(1, 1), reopened.GetSchemaVersion());
            }
        }

        [Fact]
        public void FinalizerIsFoundByNameInTheAssemblyThatHoldsIt()
        {
            // The finalizer type is looked up from the prefix namespace and the target version;
            // 1.2 finds Update1_2 in this assembly.
            var update = new SchemaUpdate { PostUpdateVersion = new SchemaVersion(1, 2), SchemaUpdaterPrefix = "SELVEREN.Common.Tests.Finalizers" };
            Assert.IsType<Finalizers.Update1_2>(update.GetPostSchemaUpdateFinalizer());

            update.PostUpdateVersion = new SchemaVersion(9, 9);
            // No type matches 9.9, so the lookup throws InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => update.GetPostSchemaUpdateFinalizer());
        }

        [Fact]
        public void UpdateListIsReadFromXml()
        {
            const string xml = @"<scu:SchemaUpdateList xmlns:scu=""http://www.sytador.com/sahara/schemaupdatelist"">
  <scu:SchemaUpdate><SchemaPrefix xmlns=""http://schemas.vendor.example/schemaupdate"">SELVEREN.Common.Resources.ProjectDatabase</SchemaPrefix>
    <PostUpdateVersion Major=""1"" Minor=""1"" xmlns=""http://schemas.vendor.example/schemaupdate"" />
    <PreUpdateVersion Major=""1"" Minor=""0"" xmlns=""http://schemas.vendor.example/schemaupdate"" /></scu:SchemaUpdate>
  <scu:SchemaUpdate><SchemaUpdaterPrefix xmlns=""http://schemas.vendor.example/schemaupdate"">SELVEREN.Common.Tests.Finalizers</SchemaUpdaterPrefix>
    <PostUpdateVersion Major=""1"" Minor=""2"" xmlns=""http://schemas.vendor.example/schemaupdate"" />
    <PreUpdateVersion Major=""1"" Minor=""1"" xmlns=""http://schemas.vendor.example/schemaupdate"" /></scu:SchemaUpdate>
</scu:SchemaUpdateList>";
            // The list has two steps, 1.0 to 1.1 and 1.1 to 1.2. The first names a schema prefix
            // and the second a finalizer prefix.
            var list = SchemaUpdateList.Deserialize(new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml)));

            // From 1.0 the path takes both steps in order, ending at 1.2 with the Update1_2
            // finalizer.
            var path = list.GetUpdatePath(new SchemaVersion(1, 0));
            Assert.Equal(2, path.Count);
            Assert.Equal(new SchemaVersion(1, 2), path[1].PostUpdateVersion);
            Assert.IsType<Finalizers.Update1_2>(path[1].GetPostSchemaUpdateFinalizer());
            // No script of that name is held by SELVEREN.Common.
            Assert.Throws<InvalidOperationException>(() => path[0].GetSchema());
        }

        [Fact]
        public void TransactionRollsBackOnErrorAndNestsInAnOuterOne()
        {
            using (var database = TestDatabase.Create())
            {
                // The exception leaves the transaction and rolls back the part added in it, so no
                // parts remain.
                Assert.Throws<InvalidOperationException>(() => database.ExecuteInTransaction(() =>
                {
                    database.AddPart("kept only by a commit");
                    throw new InvalidOperationException();
                }));
                Assert.Empty(database.PartNames());

                // The inner transaction fails and its exception is caught inside the outer one,
                // which then completes, so only the outer part survives.
                database.ExecuteInTransaction(() =>
                {
                    database.AddPart("outer");
                    Assert.Throws<InvalidOperationException>(() => database.ExecuteInTransaction(() =>
                    {
                        database.AddPart("inner");
                        throw new InvalidOperationException();
                    }));
                });
                Assert.Equal(new[] { "outer" }, database.PartNames());
            }
        }

        [Fact]
        public void MatchingResultSetsFindUpdateAndDeleteByIndex()
        {
            using (var database = TestDatabase.Create())
            {
                // AddPart returns the part's two key values, and the identity in Item1 grows by
                // one per insert.
                var first = database.AddPart("first");
                var second = database.AddPart("second");
                Assert.Equal(first.Item1 + 1, second.Item1);
                // A tag's key is the part's two key values plus the tag name, and its value is
                // read back with GetDouble.
                database.AddTag(first, "Width", 2.5);
                database.AddTag(first, "height", 4);
                database.AddTag(second, "Width", 7);

                // Keys of the primary key's leading columns; text compares without case.
                using (var command = database.GetTableDirectCommand())
                using (var tags = database.GetMatchingResultSet(command, "Tags", "PK_Tags", first.Item1, first.Item2, "HEIGHT"))
                {
                    // The three key values match the single height tag, found by HEIGHT. Its value
                    // 4 is changed to 5 and written back, and no second row follows.
                    Assert.True(tags.Read());
                    Assert.Equal(4.0, tags.GetDouble(3));
                    tags.SetDouble(3, 5);
                    database.UpdateResultSet(tags);
                    Assert.False(tags.Read());
                }
                using (var command = database.GetTableDirectCommand())
                using (var tags = database.GetMatchingResultSet(command, "Tags", "PK_Tags", first.Item1, first.Item2))
                {
                    // Two key values match both tags of the first part, returned in index order.
                    // height sorts before Width when case is ignored, which gives 5.0 and then
                    // 2.5.
                    var values = new List<double>();
                    while (tags.Read())
                    {
                        values.Add(tags.GetDouble(3));
                    }
                    Assert.Equal(new[] { 5.0, 2.5 }, values);
                }

                var deleted = false;
                database.RecordDeleted += (s, e) => deleted = true;
                using (var command = database.GetTableDirectCommand())
                using (var parts = database.GetMatchingResultSet(command, "Parts", "PK_Parts", first.Item1, first.Item2))
                {
                    Assert.True(parts.Read());
                    Assert.Equal(new DateTime(2020, 5, 17, 8, 30, 0), parts.GetDateTime(3));
                    // Deleting the part raises RecordDeleted and takes the part's two tags with
                    // it, so of the three tags only the second part's Width is left.
                    database.DeleteRecord(parts);
                }
                Assert.True(deleted);
                Assert.Equal(new[] { "second" }, database.PartNames());
                Assert.Equal(1, database.Count("Tags"));
            }
        }

        [Fact]
        public void SeekPlacesTheReaderOnTheKeyOrTheRowAfterIt()
        {
            using (var database = TestDatabase.Create())
            {
                var part = database.AddPart("part");
                database.AddTag(part, "a", 1);
                database.AddTag(part, "c", 3);

                using (var command = database.GetTableDirectCommand())
                using (var reader = database.GetTableDirectReader(command, "Tags", "PK_Tags"))
                {
                    // A seek on an existing key returns true, and the next Read lands on that row.
                    Assert.True(database.SeekReaderToMatchingRow(reader, new object[] { part.Item1, part.Item2, "c" }));
                    Assert.True(reader.Read());
                    Assert.Equal("c", reader.GetString(2));

                    // Key b is absent, so the seek returns false and the next Read gives the
                    // following row in key order, c, after which nothing is left.
                    Assert.False(database.SeekReaderToMatchingRow(reader, new object[] { part.Item1, part.Item2, "b" }));
                    Assert.True(reader.Read());
                    Assert.Equal("c", reader.GetString(2));
                    Assert.False(reader.Read());
                }
            }
        }

        [Fact]
        public void KeyAndReferenceViolationsComeBackAsTypedErrors()
        {
            using (var database = TestDatabase.Create())
            {
                var part = database.AddPart("part");
                database.AddTag(part, "a", 1);
                // A tag named A clashes with a, so keys compare without case.
                Assert.Throws<DuplicateRecordException>(() => database.AddTag(part, "A", 2));
                // No part with id 99 exists, so the tag breaks the foreign key.
                Assert.Throws<ForeignKeyConstraintException>(() => database.AddTag(Tuple.Create(99, part.Item2), "a", 1));

                // With identity insert on, the given identity value is kept.
                database.SetIdentityInsertEnabledState("Parts", true);
                database.ExecuteInTransaction(() =>
                {
                    using (var command = database.GetTableDirectCommand())
                    using (var parts = database.GetResultSetForTable(command, "Parts"))
                    {
                        var record = database.GetUpdatableRecord(parts);
                        record.SetInt32(0, 40);
                        record.SetGuid(1, Guid.NewGuid());
                        database.InsertUpdatableRecord(parts, record);
                        Assert.Equal(40, parts.GetInt32(0));
                    }
                });
                database.SetIdentityInsertEnabledState("Parts", false);
                // After identity insert is switched off, the next generated id is 41, one past the
                // inserted 40.
                Assert.Equal(41, database.AddPart("next").Item1);
            }
        }

        [Fact]
        public void CompactKeepsTheDataAndTheOpenPool()
        {
            using (var database = TestDatabase.Create())
            {
                database.AddPart("part");
                // After compaction the pool is still open and the stored part still reads back.
                database.Compact();
                Assert.True(database.IsConnectionPoolOpen);
                Assert.Equal(new[] { "part" }, database.PartNames());
            }
        }

        /// <summary>
        /// Records the database it was given and sets column 2 of every Parts row to renamed.
        /// </summary>
        private sealed class RenamingFinalizer : IPostSchemaUpdateFinalizer
        {
            public Database Database { get; private set; }

            public void FinalizeSchemaUpdate(Database database)
            {
                Database = database;
                // Cast because the result-set methods belong to SqlCeDatabase, not to Database.
                var sqlCeDatabase = (SqlCeDatabase)database;
                using (var command = sqlCeDatabase.GetCommand())
                using (var parts = sqlCeDatabase.GetResultSetForTable(command, "Parts"))
                {
                    while (parts.Read())
                    {
                        parts.SetString(2, "renamed");
                        sqlCeDatabase.UpdateResultSet(parts, false);
                    }
                }
            }
        }
    }
}

namespace SELVEREN.Common.Tests.Finalizers
{
    /// <summary>
    /// An empty finalizer that exists to be found by name for version 1.2 under the
    /// SELVEREN.Common.Tests.Finalizers prefix.
    /// </summary>
    public class Update1_2 : IPostSchemaUpdateFinalizer
    {
        public void FinalizeSchemaUpdate(Database database)
        {
        }
    }
}
