/*
 * Gives subclasses a SQL Server Compact store: open the pool, then get commands, readers and
 * updatable result sets over tables and indexes through it. Nearly every engine call is wrapped so
 * that a SqlCeException leaves as the DatabaseException chosen by the error handler. Opening the
 * pool also checks for two shared tables and creates any that are missing. Named settings are one
 * such use: a settings row points at a chain of text chunks in a string-data table, and both are
 * rewritten together in one transaction. Compact closes the pool, compacts the file and then
 * reopens the pool with the saved parameters.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlServerCe;
using System.Text;
using SELVEREN.Common.Data.SqlCe.Exceptions;

namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// Base class of SQL Server Compact databases: a pool of one connection per thread, table-direct
    /// access through indexes, updatable result sets, transactions and named settings. Engine
    /// errors reach callers as the <see cref="DatabaseException"/> types of <see cref="SqlCeErrorHandler"/>.
    /// </summary>
    public abstract class SqlCeDatabase : Database
    {
        /// <summary>
        /// The longest text stored in one string-data row. Longer setting text is split across
        /// chained rows.
        /// </summary>
        private const int StringDataChunkLength = 200;

        /// <summary>
        /// Converts each engine SqlCeException into the matching DatabaseException subclass.
        /// </summary>
        private readonly SqlCeErrorHandler _errorHandler = new SqlCeErrorHandler();
        private readonly string _fileName;
        private SqlCeConnectionPool _connectionPool;
        /// <summary>
        /// The parameters of the last open call, kept so that Compact can reopen the pool the same
        /// way.
        /// </summary>
        private SqlCeConnectionParameters _connectionParameters;

        protected SqlCeDatabase(string fileName)
        {
            // An empty name is rejected with the same exception type as a null one.
            if (string.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException("fileName");
            }

            _fileName = fileName;
        }

        public SqlCeConnectionPool ConnectionPool
        {
            get { return _connectionPool; }
        }

        public string FileName
        {
            get { return _fileName; }
        }

        /// <summary>
        /// The pool counts as closed once disposed, even before CloseConnectionPool clears the
        /// field.
        /// </summary>
        public bool IsConnectionPoolOpen
        {
            get { return _connectionPool != null && !_connectionPool.IsDisposed; }
        }

        #region Connection pool

        public void OpenConnectionPool()
        {
            OpenConnectionPool(new SqlCeConnectionParameters());
        }

        public void OpenConnectionPool(SqlCeFileMode fileMode)
        {
            OpenConnectionPool(new SqlCeConnectionParameters { FileMode = fileMode });
        }

        /// <summary>
        /// Opens the pool on this database's file (the parameters' data source is replaced) and
        /// verifies the tables. Does nothing if the pool is already open.
        /// </summary>
        public void OpenConnectionPool(SqlCeConnectionParameters connectionParameters)
        {
            ThrowIfDisposed();
            if (IsConnectionPoolOpen)
            {
                return;
            }

            // Sets DataSource on the caller's parameter object itself, so that object now names
            // this file.
            connectionParameters.DataSource = _fileName;
            _connectionParameters = connectionParameters;
            _connectionPool = new SqlCeConnectionPool(SqlCeConnectionStringFactory.GetSqlCeConnectionString(connectionParameters));
            try
            {
                // Opening the first connection here makes a missing or unreadable file fail now.
                var connection = _connectionPool.Connection;
                // Runs with the pool already assigned, so the HasTable and LoadSchema calls inside
                // go through the open pool.
                VerifyTables();
            }
            catch (Exception)
            {
                // A failure during the first connection or table check leaves the pool closed and
                // the database reusable, and the original exception is rethrown.
                CloseConnectionPool();
                throw;
            }
        }

        public void CloseConnectionPool()
        {
            // Safe to call repeatedly. The field is cleared so IsConnectionPoolOpen reports false
            // at once.
            if (_connectionPool != null)
            {
                _connectionPool.Dispose();
                _connectionPool = null;
            }
        }

        #endregion

        #region Commands and result sets

        /// <summary>
        /// The command is bound to the pool's connection and throws when the pool is closed or the
        /// database disposed. The caller owns the command and must dispose it.
        /// </summary>
        public SqlCeCommand GetCommand()
        {
            ThrowIfNotOpen();
            return _connectionPool.Connection.CreateCommand();
        }

        public SqlCeCommand GetTextCommand()
        {
            var command = GetCommand();
            command.CommandType = CommandType.Text;
            return command;
        }

        public SqlCeCommand GetTableDirectCommand()
        {
            var command = GetCommand();
            command.CommandType = CommandType.TableDirect;
            return command;
        }

        public SqlCeDataReader GetReaderForSqlCommand(SqlCeCommand command)
        {
            try
            {
                return command.ExecuteReader();
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
        }

        /// <summary>
        /// A reader over the table in the order of the index, for <see cref="SeekReaderToMatchingRow"/>.
        /// </summary>
        public SqlCeDataReader GetTableDirectReader(SqlCeCommand command, string tableName, string indexName)
        {
            // IndexName must be set for Seek to work on the reader.
            command.CommandType = CommandType.TableDirect;
            command.CommandText = tableName;
            command.IndexName = indexName;
            return GetReaderForSqlCommand(command);
        }

        /// <summary>
        /// Places the reader so that its next Read returns the first row whose index values equal
        /// <paramref name="keyValues"/>, or the row after where it would be.
        /// </summary>
        public bool SeekReaderToMatchingRow(SqlCeDataReader reader, object[] keyValues)
        {
            try
            {
                // The key values are given in the order of the index columns. The return value is
                // the one Seek gives, which tells whether a matching row was found.
                return reader.Seek(DbSeekOptions.FirstEqual, keyValues);
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
        }

        /// <summary>
        /// An updatable result set over the whole table.
        /// </summary>
        public SqlCeResultSet GetResultSetForTable(SqlCeCommand command, string tableName)
        {
            command.CommandType = CommandType.TableDirect;
            command.CommandText = tableName;
            // Clears any index left on a reused command so the whole table is read.
            command.IndexName = null;
            return ExecuteResultSet(command);
        }

        /// <summary>
        /// An updatable result set over the rows whose leading columns of the index equal
        /// <paramref name="keyValues"/>.
        /// </summary>
        public SqlCeResultSet GetMatchingResultSet(SqlCeCommand command, string tableName, string indexName, params object[] keyValues)
        {
            command.CommandType = CommandType.TableDirect;
            command.CommandText = tableName;
            command.IndexName = indexName;
            try
            {
                // A null end key together with Match limits the range to rows equal to keyValues.
                // For example, the key ("Theme") selects only the settings row named Theme.
                command.SetRange(DbRangeOptions.Match, keyValues, null);
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
            return ExecuteResultSet(command);
        }

        public SqlCeUpdatableRecord GetUpdatableRecord(SqlCeResultSet resultSet)
        {
            // The new record is bound to this result set's columns and must be inserted through
            // the same set.
            return resultSet.CreateRecord();
        }

        /// <summary>
        /// Inserts the record; the result set is then on the inserted row, so generated values such
        /// as an identity can be read from it.
        /// </summary>
        public void InsertUpdatableRecord(SqlCeResultSet resultSet, SqlCeUpdatableRecord record)
        {
            try
            {
                resultSet.Insert(record, DbInsertOptions.PositionOnInsertedRow);
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
        }

        public void UpdateResultSet(SqlCeResultSet resultSet)
        {
            UpdateResultSet(resultSet, true);
        }

        /// <summary>
        /// Writes the changes of the current row; <paramref name="raiseEvent"/> tells whether
        /// RecordUpdated is raised.
        /// </summary>
        public void UpdateResultSet(SqlCeResultSet resultSet, bool raiseEvent)
        {
            try
            {
                // Commits the edits to the current row. The event is raised only after the update
                // succeeds.
                resultSet.Update();
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
            if (raiseEvent)
            {
                RaiseRecordUpdated();
            }
        }

        public void DeleteRecord(SqlCeResultSet resultSet)
        {
            DeleteRecord(resultSet, true);
        }

        /// <summary>
        /// Deletes the current row; <paramref name="raiseEvent"/> tells whether RecordDeleted is raised.
        /// </summary>
        public void DeleteRecord(SqlCeResultSet resultSet, bool raiseEvent)
        {
            try
            {
                resultSet.Delete();
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
            if (raiseEvent)
            {
                RaiseRecordDeleted();
            }
        }

        /// <summary>
        /// While enabled, inserts into the table keep the values given for its identity column.
        /// </summary>
        public void SetIdentityInsertEnabledState(string tableName, bool enabled)
        {
            using (var command = GetTextCommand())
            {
                // The table name goes into the text in square brackets, as an identifier.
                command.CommandText = string.Format("SET IDENTITY_INSERT [{0}] {1}", tableName, enabled ? "ON" : "OFF");
                ExecuteNonQuery(command);
            }
        }

        #endregion

        #region Database

        public override void ExecuteInTransaction(Action action)
        {
            // Commits with CommitMode.Deferred.
            ExecuteInTransaction(action, CommitMode.Deferred);
        }

        /// <summary>
        /// Runs the action in a transaction on this thread's connection; a transaction opened inside
        /// another one is nested in it. Any exception rolls the transaction back and is rethrown.
        /// </summary>
        protected virtual void ExecuteInTransaction(Action action, CommitMode commitMode)
        {
            ThrowIfNotOpen();
            SqlCeTransaction transaction;
            try
            {
                // A failure to start the transaction is converted here, outside the try below, so
                // there is nothing to roll back.
                transaction = _connectionPool.Connection.BeginTransaction();
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }

            try
            {
                action();
                transaction.Commit(commitMode);
            }
            catch (SqlCeException exception)
            {
                // Also reached when Commit itself fails, so a commit error rolls the transaction
                // back too.
                transaction.Rollback();
                throw _errorHandler.GetDatabaseException(exception);
            }
            catch (Exception)
            {
                transaction.Rollback();
                throw;
            }
        }

        /// <summary>
        /// Needs an open pool. It tries to open a table-direct reader on the table and disposes the
        /// reader at once.
        /// </summary>
        public override bool HasTable(string tableName)
        {
            using (var command = GetTableDirectCommand())
            {
                command.CommandText = tableName;
                try
                {
                    using (command.ExecuteReader())
                    {
                        return true;
                    }
                }
                catch (SqlCeException exception)
                {
                    var databaseException = _errorHandler.GetDatabaseException(exception);
                    if (databaseException is DatabaseTableDoesNotExistException)
                    {
                        // Only the missing-table error means false. Any other engine error still
                        // reaches the caller.
                        return false;
                    }
                    throw databaseException;
                }
            }
        }

        public override void LoadSchema(IList<string> schemaSqlQueries)
        {
            // A null or empty list does nothing.
            if (schemaSqlQueries == null || schemaSqlQueries.Count == 0)
            {
                return;
            }

            if (!IsConnectionPoolOpen)
            {
                // With the pool closed, the work goes to SqlCeDatabaseCreator on the file.
                new SqlCeDatabaseCreator().LoadSchema(_fileName, schemaSqlQueries);
                return;
            }

            foreach (var sql in schemaSqlQueries)
            {
                // Queries are trimmed, and blank ones are skipped.
                var query = sql.Trim();
                if (string.IsNullOrEmpty(query))
                {
                    continue;
                }

                using (var command = GetTextCommand())
                {
                    command.CommandText = query;
                    try
                    {
                        // Each query runs on its own, outside a transaction, so queries before a
                        // failing one stay applied.
                        command.ExecuteNonQuery();
                    }
                    catch (SqlCeException exception)
                    {
                        // The message names the failing query, and the converted engine error is
                        // kept as the inner exception.
                        throw new SqlCeSchemaUpdateException(string.Format("Unable to update schema. Error occurred with the following query: {0}", query), _errorHandler.GetDatabaseException(exception));
                    }
                }
            }
        }

        /// <summary>
        /// Compacts the database file; the pool is closed meanwhile and opened again if it was open.
        /// </summary>
        public override void Compact()
        {
            ThrowIfDisposed();
            // Reads the parameters and the open state before CloseConnectionPool changes them.
            var parameters = _connectionParameters;
            var wasOpen = IsConnectionPoolOpen;
            CloseConnectionPool();

            // The engine gets a connection string with only the file name, not the saved
            // parameters.
            var connectionString = SqlCeConnectionStringFactory.GetSqlCeConnectionString(new SqlCeConnectionParameters { DataSource = _fileName });
            try
            {
                using (var engine = new SqlCeEngine(connectionString))
                {
                    engine.Compact(null);
                }
            }
            catch (SqlCeException exception)
            {
                // The engine error passes through the error handler's ThrowDatabaseException.
                _errorHandler.ThrowDatabaseException(exception);
            }

            if (wasOpen)
            {
                // Reopens with the earlier parameters, which also runs VerifyTables again.
                OpenConnectionPool(parameters);
            }
        }

        #endregion

        #region Settings

        /// <summary>
        /// Stores a named setting as text, replacing any earlier value of that name.
        /// </summary>
        public void SaveSetting<T>(string name, T value, Func<T, string> valueConverter)
        {
            // A null result from the converter is stored as empty text.
            var text = valueConverter(value) ?? string.Empty;
            var settingsMapper = new SettingsTableMapper();
            var stringDataMapper = new StringDataTableMapper();

            // Deleting the old value and writing the new one share one transaction, so a failure
            // leaves the previous setting in place.
            ExecuteInTransaction(() =>
            {
                var oldStringId = RemoveSetting(name, settingsMapper);
                if (oldStringId != null)
                {
                    DeleteStringData(oldStringId.Value, stringDataMapper);
                }

                // The text is kept in chunks chained by NextId, written last to first so each
                // chunk can point at the one after it.
                int? nextId = null;
                using (var command = GetTableDirectCommand())
                using (var resultSet = GetResultSetForTable(command, StringDataTableMapper.TableName))
                {
                    // The last chunk starts at the largest multiple of 200 below the length. For
                    // 450 characters, (449 / 200) * 200 = 400, so the chunks are 400–449, 200–399
                    // and 0–199. For empty text, -1 / 200 is 0, so one empty chunk is written.
                    var start = Math.Max(0, (text.Length - 1) / StringDataChunkLength * StringDataChunkLength);
                    for (; start >= 0; start -= StringDataChunkLength)
                    {
                        var chunk = text.Substring(start, Math.Min(StringDataChunkLength, text.Length - start));
                        var record = GetUpdatableRecord(resultSet);
                        stringDataMapper.FillRecord(record.ToSettableRecord(), chunk, nextId);
                        InsertUpdatableRecord(resultSet, record);
                        // Reads the identity of the chunk just inserted, from the row the result
                        // set now sits on. That identity becomes the next link, so after the loop
                        // nextId holds the first chunk.
                        nextId = stringDataMapper.GetId(resultSet);
                    }
                }

                using (var command = GetTableDirectCommand())
                using (var resultSet = GetResultSetForTable(command, SettingsTableMapper.TableName))
                {
                    var record = GetUpdatableRecord(resultSet);
                    // The settings row points at the first chunk of the chain.
                    settingsMapper.FillRecord(record.ToSettableRecord(), name, nextId);
                    InsertUpdatableRecord(resultSet, record);
                }
            });
        }

        /// <summary>
        /// Reads a named setting through <paramref name="converter"/>; a setting never saved gives
        /// the default of <typeparamref name="T"/> without calling the converter.
        /// </summary>
        public T GetSetting<T>(string name, Func<string, T> converter)
        {
            var settingsMapper = new SettingsTableMapper();
            var stringDataMapper = new StringDataTableMapper();
            int? stringId;
            using (var command = GetTableDirectCommand())
            using (var resultSet = GetMatchingResultSet(command, SettingsTableMapper.TableName, SettingsTableMapper.PrimaryKey, name))
            {
                // A missing name returns without calling the converter. A setting saved as empty
                // text still has one chunk, so the converter receives "".
                if (!resultSet.Read())
                {
                    return default(T);
                }
                stringId = settingsMapper.GetStringDataId(resultSet);
            }

            var text = new StringBuilder();
            // Follows NextId from chunk to chunk and appends the text in order. A missing chunk
            // ends the walk, and the text read so far is kept.
            while (stringId != null)
            {
                using (var command = GetTableDirectCommand())
                using (var resultSet = GetMatchingResultSet(command, StringDataTableMapper.TableName, StringDataTableMapper.PrimaryKey, stringId.Value))
                {
                    if (!resultSet.Read())
                    {
                        break;
                    }
                    text.Append(stringDataMapper.GetStringData(resultSet));
                    stringId = stringDataMapper.GetNextId(resultSet);
                }
            }
            return converter(text.ToString());
        }

        /// <summary>
        /// Deletes the settings row without raising RecordDeleted. It returns the first chunk's id,
        /// or null when there was no such setting.
        /// </summary>
        private int? RemoveSetting(string name, SettingsTableMapper settingsMapper)
        {
            using (var command = GetTableDirectCommand())
            using (var resultSet = GetMatchingResultSet(command, SettingsTableMapper.TableName, SettingsTableMapper.PrimaryKey, name))
            {
                if (!resultSet.Read())
                {
                    return null;
                }
                var stringId = settingsMapper.GetStringDataId(resultSet);
                DeleteRecord(resultSet, false);
                return stringId;
            }
        }

        private void DeleteStringData(int stringId, StringDataTableMapper stringDataMapper)
        {
            int? nextId = stringId;
            while (nextId != null)
            {
                using (var command = GetTableDirectCommand())
                using (var resultSet = GetMatchingResultSet(command, StringDataTableMapper.TableName, StringDataTableMapper.PrimaryKey, nextId.Value))
                {
                    if (!resultSet.Read())
                    {
                        return;
                    }
                    // The next link is read before the delete, because the row and its NextId are
                    // gone afterwards.
                    nextId = stringDataMapper.GetNextId(resultSet);
                    DeleteRecord(resultSet, false);
                }
            }
        }

        #endregion

        #region Protected

        /// <summary>
        /// Creates the tables every database of this kind needs when they are missing; run when the
        /// pool opens.
        /// </summary>
        protected virtual void VerifyTables()
        {
            // String data is checked first.
            if (!HasTable(StringDataTableMapper.TableName))
            {
                LoadSchema(StringDataTableMapper.GetTableSchema());
            }
            if (!HasTable(SettingsTableMapper.TableName))
            {
                LoadSchema(SettingsTableMapper.GetTableSchema());
            }
        }

        protected void ThrowIfNotOpen()
        {
            // A disposed database reports that first, before the closed-pool error.
            ThrowIfDisposed();
            if (!IsConnectionPoolOpen)
            {
                throw new DatabaseConnectionNotOpenException("The database isn't open.");
            }
        }

        protected override void DisposeManagedFields()
        {
            // The pool is closed before the base class disposes its own fields.
            CloseConnectionPool();
            base.DisposeManagedFields();
        }

        #endregion

        private SqlCeResultSet ExecuteResultSet(SqlCeCommand command)
        {
            try
            {
                // Scrollable and Updatable make the set usable for Read, Insert, Update and
                // Delete.
                return command.ExecuteResultSet(ResultSetOptions.Updatable | ResultSetOptions.Scrollable);
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
        }

        private void ExecuteNonQuery(SqlCeCommand command)
        {
            try
            {
                command.ExecuteNonQuery();
            }
            catch (SqlCeException exception)
            {
                throw _errorHandler.GetDatabaseException(exception);
            }
        }
    }
}
