// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// a connection to a database file. Each SqlCeConnection owns one SQLite connection; nested
// transactions become SQLite savepoints.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SQLite;
using System.IO;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeConnection : IDisposable
    {
        private SQLiteConnection _connection;
        private readonly Dictionary<string, bool> _identityInsert = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
        private int _transactionDepth;

        public SqlCeConnection()
        {
        }

        public SqlCeConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        /// <summary>
        /// The database file named by the connection string.
        /// </summary>
        public string DataSource
        {
            get { return ReadSetting(ConnectionString, "Data Source"); }
        }

        public string Database
        {
            get { return DataSource; }
        }

        public ConnectionState State
        {
            get { return _connection == null ? ConnectionState.Closed : _connection.State; }
        }

        public void Open()
        {
            if (State == ConnectionState.Open)
            {
                throw new InvalidOperationException("The connection is already open.");
            }
            var fileName = DataSource;
            if (string.IsNullOrEmpty(fileName) || !File.Exists(fileName))
            {
                throw SqlCeException.FileMissing(fileName ?? string.Empty);
            }
            var timeout = ReadSetting(ConnectionString, "Default Lock Timeout");
            int lockTimeout;
            if (!int.TryParse(timeout, out lockTimeout))
            {
                lockTimeout = 5000;
            }
            // The busy timeout takes effect when the connection opens, so it is set before Open.
            _connection = new SQLiteConnection(OpenString(fileName, true)) { BusyTimeout = lockTimeout };
            try
            {
                _connection.Open();
                // Reading the schema makes a file that is no database fail here, as SQL Server
                // Compact fails on open.
                Execute("SELECT COUNT(*) FROM sqlite_master;");
            }
            catch (SQLiteException exception)
            {
                _connection.Dispose();
                _connection = null;
                throw SqlCeException.From(exception);
            }
        }

        public void Close()
        {
            if (_connection != null)
            {
                _connection.Dispose();
                _connection = null;
                _transactionDepth = 0;
            }
        }

        public void Dispose()
        {
            Close();
        }

        public SqlCeCommand CreateCommand()
        {
            return new SqlCeCommand { Connection = this };
        }

        public SqlCeTransaction BeginTransaction()
        {
            return BeginTransaction(IsolationLevel.ReadCommitted);
        }

        /// <summary>
        /// The isolation level is only recorded on the transaction in this stub, and every
        /// outermost transaction starts as BEGIN IMMEDIATE, while SQL Server Compact applies the
        /// requested level.
        /// </summary>
        public SqlCeTransaction BeginTransaction(IsolationLevel isolationLevel)
        {
            var depth = ++_transactionDepth;
            try
            {
                Execute(depth == 1 ? "BEGIN IMMEDIATE;" : "SAVEPOINT sqlce_" + depth + ";");
            }
            catch
            {
                _transactionDepth--;
                throw;
            }
            return new SqlCeTransaction(this, depth, isolationLevel);
        }

        internal void EndTransaction(int depth, bool commit)
        {
            if (depth != _transactionDepth)
            {
                throw new InvalidOperationException("A nested transaction is still open.");
            }
            _transactionDepth--;
            if (_connection == null)
            {
                return;
            }
            if (depth == 1)
            {
                Execute(commit ? "COMMIT;" : "ROLLBACK;");
            }
            else
            {
                Execute(commit ? "RELEASE sqlce_" + depth + ";" : "ROLLBACK TO sqlce_" + depth + "; RELEASE sqlce_" + depth + ";");
            }
        }

        internal SQLiteConnection Inner
        {
            get
            {
                if (State != ConnectionState.Open)
                {
                    throw new InvalidOperationException("The connection is not open.");
                }
                return _connection;
            }
        }

        internal bool IsIdentityInsertOn(string table)
        {
            bool on;
            return _identityInsert.TryGetValue(table, out on) && on;
        }

        internal void SetIdentityInsert(string table, bool on)
        {
            _identityInsert[table] = on;
        }

        internal int Execute(string sql)
        {
            try
            {
                using (var command = Inner.CreateCommand())
                {
                    command.CommandText = sql;
                    return command.ExecuteNonQuery();
                }
            }
            catch (SQLiteException exception)
            {
                throw SqlCeException.From(exception);
            }
        }

        internal static string OpenString(string fileName, bool failIfMissing)
        {
            var builder = new SQLiteConnectionStringBuilder
            {
                DataSource = fileName,
                FailIfMissing = failIfMissing,
                ForeignKeys = true,
                BinaryGUID = true,
                Pooling = false,
            };
            return builder.ConnectionString;
        }

        internal static string ReadSetting(string connectionString, string key)
        {
            if (string.IsNullOrEmpty(connectionString))
            {
                return null;
            }
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
            object value;
            return builder.TryGetValue(key, out value) ? Convert.ToString(value) : null;
        }
    }

    public sealed class SqlCeTransaction : IDisposable
    {
        private readonly SqlCeConnection _connection;
        private readonly int _depth;
        private bool _done;

        internal SqlCeTransaction(SqlCeConnection connection, int depth, IsolationLevel isolationLevel)
        {
            _connection = connection;
            _depth = depth;
            IsolationLevel = isolationLevel;
        }

        public SqlCeConnection Connection
        {
            get { return _connection; }
        }

        public IsolationLevel IsolationLevel { get; private set; }

        public void Commit()
        {
            Commit(CommitMode.Deferred);
        }

        /// <summary>
        /// SQLite writes a commit through at once, so both modes behave as Immediate.
        /// </summary>
        public void Commit(CommitMode mode)
        {
            Finish(true);
        }

        public void Rollback()
        {
            Finish(false);
        }

        public void Dispose()
        {
            if (!_done)
            {
                Finish(false);
            }
        }

        private void Finish(bool commit)
        {
            if (_done)
            {
                throw new InvalidOperationException("The transaction has already been committed or rolled back.");
            }
            _done = true;
            _connection.EndTransaction(_depth, commit);
        }
    }
}
