/*
 * Gives each managed thread its own SQLiteConnection. A connection is created from
 * ConnectionString on a thread's first request, kept in a dictionary keyed by thread id, and
 * reopened if it is found closed. Every path that opens a connection subscribes the trace handler
 * and then calls LoadExtensions. Dispose disposes every stored connection and marks the pool
 * disposed, after which Connection throws.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Threading;

namespace SELVEREN.Common.Data.SQLite
{
    public class SQLiteConnectionPool : IDisposable
    {
        /// <summary>
        /// Guards the dictionary and IsDisposed in both Connection and Dispose.
        /// </summary>
        private readonly object _connectionsPadlock = new object();
        public SQLiteConnectionPool(string connectionString)
        {
            _connections = new Dictionary<int, SQLiteConnection>();
            ConnectionString = connectionString;
        }

        public SQLiteConnection Connection
        {
            get
            {
                lock (_connectionsPadlock)
                {
                    // Checked before the dictionary is touched, because Dispose sets the
                    // dictionary to null.
                    if (IsDisposed)
                    {
                        throw new ObjectDisposedException("The connection pool has been disposed.");
                    }

                    // Entries are never removed, so a thread's connection stays in the pool after
                    // the thread ends, until Dispose.
                    var threadId = Thread.CurrentThread.ManagedThreadId;
                    SQLiteConnection result;
                    if (_connections.ContainsKey(threadId))
                    {
                        result = _connections[threadId];
                        // A closed connection is reopened in place, and LoadExtensions runs again
                        // after that Open.
                        if (result.State != System.Data.ConnectionState.Open)
                        {
                            result.Trace += new System.Data.SQLite.SQLiteTraceEventHandler(SqlTrace);
                            result.Open();
                            LoadExtensions(result);
                        }
                    }
                    else
                    {
                        result = new SQLiteConnection(ConnectionString);
                        result.Trace += new System.Data.SQLite.SQLiteTraceEventHandler(SqlTrace);
                        result.Open();
                        LoadExtensions(result);
                        _connections.Add(threadId, result);
                    }
                    return result;
                }
            }
        }

        void SqlTrace(object sender, System.Data.SQLite.TraceEventArgs e)
        {
        }

        public string ConnectionString { get; private set; }

        public bool IsDisposed { get; private set; }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected void Dispose(bool disposing)
        {
            lock (_connectionsPadlock)
            {
                // A second Dispose call finds IsDisposed already set and does nothing.
                if (disposing && !IsDisposed)
                {
                    foreach (var pair in _connections)
                    {
                        if (pair.Value != null)
                        {
                            var connection = pair.Value;
                            connection.Trace -= new System.Data.SQLite.SQLiteTraceEventHandler(SqlTrace);
                            connection.Dispose();
                        }
                    }
                    _connections = null;
                    IsDisposed = true;
                }
            }
        }

        /// <summary>
        /// Hook for subclasses, called right after every Open on a new or reopened connection; the
        /// base version does nothing.
        /// </summary>
        protected virtual void LoadExtensions(SQLiteConnection connection)
        { }

        private Dictionary<int, SQLiteConnection> _connections;
    }
}
