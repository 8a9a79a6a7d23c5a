using System;
using System.Collections.Generic;
using System.Data.SqlServerCe;
using System.Threading;

namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// Pool that keeps one SqlCeConnection per managed thread, keyed by ManagedThreadId; a
    /// connection is only ever handed back to the thread that created it.
    /// </summary>
    public class SqlCeConnectionPool : IDisposable
    {
        #region Fields (5)

        private readonly object _connectionsPadlock = new object();
        private readonly SqlCeErrorHandler _errorHandler = new SqlCeErrorHandler();

        private Dictionary<int, SqlCeConnection> _connections;

        #endregion

        public SqlCeConnectionPool(string connectionString)
        {
            _connections = new Dictionary<int, SqlCeConnection>();
            ConnectionString = connectionString;
        }

        #region Properties (4)

        /// <summary>
        /// Gets the connection string.
        /// </summary>
        /// <value>The connection string.</value>
        public string ConnectionString { get; private set; }

        /// <summary>
        /// Gets the connection for the current thread, opening it when needed.
        /// </summary>
        /// <value>The connection.</value>
        /// <exception cref="InvalidOperationException">If called after <see cref="IDisposable.Dispose"/>
        /// has been called.</exception>
        /// <exception cref="DatabaseLockedException">When a database is already locked.</exception>
        /// <exception cref="DatabaseFileSharingException">When a database is opened for
        /// sharing but is on an SD card or network share that doesn't
        /// support it.</exception>
        public SqlCeConnection Connection
        {
            get
            {
                lock (_connectionsPadlock)
                {
                    if (IsDisposed)
                    {
                        throw new InvalidOperationException("The connection pool has been disposed");
                    }

                    // The thread id is the key, so a thread id reused after its thread ends gets
                    // the connection left behind by the earlier thread.
                    int currentThreadId = Thread.CurrentThread.ManagedThreadId;
                    if (_connections.ContainsKey(currentThreadId))
                    {
                        var connection = _connections[currentThreadId];
                        // A pooled connection may have been closed by OpenExclusiveConnection for
                        // another thread, so it is reopened here instead of being replaced.
                        if (connection.State != System.Data.ConnectionState.Open)
                        {
                            try
                            {
                                connection.Open();
                            }
                            catch (SqlCeException exception)
                            {
                                var databaseException = _errorHandler.GetDatabaseException(exception);
                                // A sharing failure falls back to exclusive mode, which closes
                                // every other connection in the pool first.
                                if (databaseException is Exceptions.DatabaseFileSharingException)
                                {
                                    // most likely this isn't a SD card of network share
                                    // try opening an exclusive connection
                                    OpenExclusiveConnection(connection);
                                }
                                else
                                {
                                    throw databaseException;
                                }
                            }
                        }
                        return connection;
                    }

                    // First call on this thread: the connection is added to the pool only after it
                    // opens, so a failed open leaves no entry behind.
                    var sqlCeConnection = new SqlCeConnection(ConnectionString);
                    try
                    {
                        sqlCeConnection.Open();
                    }
                    catch (SqlCeException exception)
                    {
                        var databaseException = _errorHandler.GetDatabaseException(exception);
                        if (databaseException is Exceptions.DatabaseFileSharingException)
                        {
                            // most likely this isn't a SD card of network share
                            // try opening an exclusive connection
                            OpenExclusiveConnection(sqlCeConnection);
                        }
                        else
                        {
                            throw databaseException;
                        }
                    }
                    _connections.Add(currentThreadId, sqlCeConnection);
                    return sqlCeConnection;
                }
            }
        }

        /// <summary>
        /// Opens an exclusive connection.
        /// </summary>
        /// <param name="connection">The connection.</param>
        private void OpenExclusiveConnection(SqlCeConnection connection)
        {
            // close all open connections in this pool first
            foreach (var keyValuePair in _connections)
            {
                // Runs under the pool lock taken by Connection; an exclusive open would fail while
                // other connections in this pool still hold the file.
                var connectionInPool = keyValuePair.Value;
                if (connectionInPool.State == System.Data.ConnectionState.Open)
                {
                    connectionInPool.Close();
                }
            }

            // This open uses the same connection string as before, so it succeeds only once the
            // connections closed above no longer share the file.
            connection.Open();
        }

        /// <summary>
        /// Gets whether this pool is disposed.
        /// </summary>
        /// <value>When <c>true</c> the pool is disposed.</value>
        public bool IsDisposed { get; private set; }

        #endregion Properties

        #region Methods (3)

        // Public Methods (2) 

        /// <summary>
        /// Disposes this instance.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes this instance.
        /// </summary>
        /// <param name="disposing">A value indicating whether or not
        /// Dispose is being called explicitly.</param>
        protected void Dispose(bool disposing)
        {
            lock (_connectionsPadlock)
            {
                // Disposing twice does nothing; after this, Connection throws
                // InvalidOperationException.
                if (disposing && !IsDisposed)
                {
                    foreach (var keyValuePair in _connections)
                    {
                        if (keyValuePair.Value != null)
                        {
                            var connection = keyValuePair.Value;
                            connection.Dispose();
                        }
                    }
                    // Setting the dictionary to null means any use of the pool after disposal that
                    // skips the IsDisposed check fails.
                    _connections = null;
                    IsDisposed = true;
                }
            }
        }

        #endregion Methods
    }
}
