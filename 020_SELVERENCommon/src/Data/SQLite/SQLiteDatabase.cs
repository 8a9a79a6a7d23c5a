/*
 * Wraps a SQLite file, or the in-memory database named ":memory:", behind a connection pool that
 * must be opened with OpenConnectionPool before the command helpers are used. Every command helper
 * goes through GetCommand, which checks that the instance isn't disposed and that the pool is
 * open, then creates the command on the pool's connection. Schema loading is the exception: it
 * uses the pooled connection when one is open and otherwise opens a short-lived connection of its
 * own. Disposal closes the pool and clears the provider's connection pools.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;

namespace SELVEREN.Common.Data.SQLite
{
    public abstract class SQLiteDatabase : Database
    {
        #region Fields (2)

        private readonly string _fileName;
        private SQLiteConnectionPool _connectionPool;

        #endregion Fields

        #region Constructors (1)

        // Protected Constructors (1) 

        protected SQLiteDatabase(string fileName)
        {
            if(string.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException("fileName");
            }
            // The in-memory name is exempt from the existence check because it names no file; any
            // other path must already exist, since nothing here creates it.
            if(!Equals(fileName, ":memory:") && !File.Exists(fileName))
            {
                throw new ArgumentException("The specified project file does not exist.", "fileName");
            }

            _fileName = fileName;
        }

        #endregion Constructors

        #region Properties (3)

        public SQLiteConnectionPool ConnectionPool
        {
            get { return _connectionPool; }
        }

        public string FileName { get { return _fileName; } }

        /// <summary>
        /// Reads false before the first open and also after the pool was disposed, so a pool
        /// disposed elsewhere counts as closed and OpenConnectionPool will replace it.
        /// </summary>
        public bool IsConnectionPoolOpen { get { return _connectionPool != null && !_connectionPool.IsDisposed; } }

        #endregion Properties

        #region Methods (16)

        // Public Methods (13) 

        public override void Compact()
        {
            Vacuum();
        }

        /// <summary>
        /// The transaction is begun on the pooled connection, so the action's commands must use
        /// that same connection, for example via GetCommand, to take part in it. Any exception
        /// rolls the transaction back and is rethrown with its original stack.
        /// </summary>
        public override void ExecuteInTransaction(Action action)
        {
            using (var transaction = ConnectionPool.Connection.BeginTransaction())
            {
                try
                {
                    action();
                    transaction.Commit();
                }
                catch (Exception)
                {
                    transaction.Rollback();
                    throw;
                }
            }
        }

        public override bool HasTable(string tableName)
        {
            using (var command = GetTextCommand())
            {
                // The table name is bound as a parameter, so quotes in it need no escaping; a
                // count above zero means the table exists.
                command.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @tableName;";
                command.Parameters.AddWithValue("@tableName", tableName);

                var count = Convert.ToInt32(command.ExecuteScalar());
                return count > 0;
            }
        }

        public override void LoadSchema(IList<string> schemaSqlQueries)
        {
            if (schemaSqlQueries == null || schemaSqlQueries.Count == 0)
            {
                return;
            }

            // With an open pool the schema runs on the shared connection; otherwise a temporary
            // connection with foreign keys on is opened and disposed afterwards, so schemas can be
            // loaded before OpenConnectionPool.
            if (IsConnectionPoolOpen && ConnectionPool.Connection != null)
            {
                var connection = ConnectionPool.Connection;
                LoadSchema(connection, schemaSqlQueries);
            }
            else
            {
                using(var connection = new SQLiteConnection(string.Format("DataSource = {0}; Pooling = True; Foreign Keys = True", _fileName)))
                {
                    connection.Open();
                    LoadSchema(connection, schemaSqlQueries);
                }
            }
        }

        public void CloseConnectionPool()
        {
            if (_connectionPool != null)
            {
                _connectionPool.Dispose();
                _connectionPool = null;
                // Clearing the provider's pools after the dispose releases connections the
                // provider still holds as well as this wrapper's own.
                SQLiteConnection.ClearAllPools();
            }
        }

        /// <summary>
        /// Gets the command.
        /// </summary>
        /// <returns>A <see cref="SQLiteCommand"/>
        /// </returns>
        public SQLiteCommand GetCommand()
        {
            // Fails with InvalidOperationException when the pool isn't open, rather than later on
            // a null pool.
            ThrowIfNotOpen();
            return _connectionPool.Connection.CreateCommand();
        }

        public SQLiteDataReader GetReaderForSqlCommand(SQLiteCommand command)
        {
            return command.ExecuteReader();
        }

        public SQLiteCommand GetTableDirectCommand()
        {
            var command = GetCommand();
            command.CommandType = System.Data.CommandType.TableDirect;
            return command;
        }

        public SQLiteCommand GetTextCommand()
        {
            var command = GetCommand();
            command.CommandType = System.Data.CommandType.Text;
            return command;
        }

        /// <summary>
        /// Opens the connection pool.  Does nothing if the connection pool is already
        /// open.
        /// </summary>
        public void OpenConnectionPool()
        {
            if (IsConnectionPoolOpen)
            {
                return;
            }

            // A new pool is created when none exists or the previous one was disposed; its
            // connection string also turns foreign keys on.
            _connectionPool = new SQLiteConnectionPool(string.Format("DataSource = {0}; Foreign Keys = True; Pooling = True", _fileName));
        }

        // Private Methods (2) 

        private void LoadSchema(SQLiteConnection connection, IEnumerable<string> schemaSqlQueries)
        {
            foreach (var sql in schemaSqlQueries)
            {
                // Entries that are blank after trimming are skipped, so the list may contain empty
                // pieces; the trimmed text is what runs.
                var query = sql.Trim();
                if (string.IsNullOrEmpty(query))
                {
                    continue;
                }

                using (var cmd = connection.CreateCommand())
                {
                    cmd.CommandType = System.Data.CommandType.Text;
                    cmd.CommandText = query;
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Vacuums (compresses) the database file.
        /// </summary>
        private void Vacuum()
        {
            // Needs an open pool, because the command comes from GetTextCommand.
            using (var command = GetTextCommand())
            {
                command.CommandText = "vacuum;";
                command.ExecuteNonQuery();
            }
        }

        // Protected Methods (2) 

        protected void ThrowIfNotOpen()
        {
            ThrowIfDisposed();
            if (!IsConnectionPoolOpen)
            {
                throw new InvalidOperationException("The database isn't open.");
            }
        }

        protected override void DisposeManagedFields()
        {
            CloseConnectionPool();
            base.DisposeManagedFields();
        }

        public void ClearTable(string table)
        {
            using (var command = GetTextCommand())
            {
                // Embedded double quotes are doubled inside the quoted identifier, so a table
                // named a"b becomes DELETE FROM "a""b".
                command.CommandText = string.Format("DELETE FROM \"{0}\"", (table ?? string.Empty).Replace("\"", "\"\""));
                command.ExecuteNonQuery();
            }
        }

        #endregion Methods
    }
}
