// Stand-in for the Sync Framework provider of SQL Server Compact: the metadata it keeps in the
// database. Every object is named with the scope's object prefix:
//   <prefix>_store_info     this replica's id, its change counter and, while changes are being
//                           applied, the replica they come from;
//   <prefix>_scope_info     each scope and its tables;
//   <prefix>_scope_anchors  per scope and peer, this replica's counter when the peer last got
//                           all its changes;
//   <prefix>_<table>_tracking  per row key: counter of the last change and of the insert, a
//                           tombstone flag and the peer the change came from, kept up to date by
//                           triggers on the table.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlServerCe;
using System.Globalization;
using System.Linq;
using Microsoft.Synchronization.Data;

namespace Microsoft.Synchronization.Data.SqlServerCe
{
    internal sealed class SyncStore
    {
        private readonly SqlCeConnection _connection;
        private readonly string _prefix;

        public SyncStore(SqlCeConnection connection, string objectPrefix)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            _connection = connection;
            _prefix = string.IsNullOrEmpty(objectPrefix) ? "Sync" : objectPrefix;
        }

        public SqlCeConnection Connection
        {
            get { return _connection; }
        }

        public string StoreTable
        {
            get { return _prefix + "_store_info"; }
        }

        public string ScopeTable
        {
            get { return _prefix + "_scope_info"; }
        }

        public string AnchorTable
        {
            get { return _prefix + "_scope_anchors"; }
        }

        public string TrackingTable(string table)
        {
            return _prefix + "_" + table + "_tracking";
        }

        public static string Quote(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        #region Plain statements

        public int Execute(string sql, params object[] values)
        {
            using (var command = Command(sql, values))
            {
                return command.ExecuteNonQuery();
            }
        }

        public object Scalar(string sql, params object[] values)
        {
            using (var command = Command(sql, values))
            {
                return command.ExecuteScalar();
            }
        }

        /// <summary>
        /// The rows of a query, as a table named <paramref name="tableName"/>.
        /// </summary>
        public DataTable Query(string tableName, string sql, params object[] values)
        {
            var table = new DataTable(tableName);
            using (var command = Command(sql, values))
            using (var reader = command.ExecuteReader())
            {
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    table.Columns.Add(reader.GetName(i), reader.GetFieldType(i) ?? typeof(object));
                }
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    table.Rows.Add(row);
                }
            }
            return table;
        }

        private SqlCeCommand Command(string sql, object[] values)
        {
            var command = _connection.CreateCommand();
            command.CommandText = sql;
            for (int i = 0; i < values.Length; i++)
            {
                command.Parameters.AddWithValue("@p" + i.ToString(CultureInfo.InvariantCulture), values[i] ?? DBNull.Value);
            }
            return command;
        }

        #endregion

        public bool TableExists(string name)
        {
            return Convert.ToInt64(Scalar("SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @p0", name)) > 0;
        }

        public bool IsStoreProvisioned
        {
            get { return TableExists(StoreTable); }
        }

        public Guid ReplicaId
        {
            get { return new Guid((string)Scalar("SELECT replica_id FROM " + Quote(StoreTable))); }
        }

        public long Tick
        {
            get { return Convert.ToInt64(Scalar("SELECT tick FROM " + Quote(StoreTable))); }
        }

        public void SetApplyingPeer(Guid? peer)
        {
            Execute("UPDATE " + Quote(StoreTable) + " SET applying_peer = @p0", peer.HasValue ? (object)peer.Value.ToString() : DBNull.Value);
        }

        #region Table descriptions

        /// <summary>
        /// Reads a table's columns and key: the declared primary key, or else the columns of the
        /// table's index whose name starts with PK (a key added as a named constraint).
        /// </summary>
        public DbSyncTableDescription DescribeTable(string tableName)
        {
            var columns = Query(tableName, "PRAGMA table_info(" + Quote(tableName) + ")");
            if (columns.Rows.Count == 0)
            {
                throw new InvalidOperationException("The table " + tableName + " does not exist.");
            }
            var description = new DbSyncTableDescription(tableName);
            foreach (DataRow row in columns.Rows)
            {
                description.Columns.Add(new DbSyncColumnDescription(Convert.ToString(row["name"]), Convert.ToString(row["type"]))
                {
                    IsPrimaryKey = Convert.ToInt64(row["pk"]) > 0
                });
            }
            if (!description.Columns.Any(c => c.IsPrimaryKey))
            {
                var index = Scalar("SELECT name FROM sqlite_master WHERE type = 'index' AND tbl_name = @p0 AND name LIKE 'PK%'", tableName) as string;
                if (index == null)
                {
                    throw new InvalidOperationException("The table " + tableName + " has no primary key.");
                }
                foreach (DataRow row in Query(index, "PRAGMA index_info(" + Quote(index) + ")").Rows)
                {
                    var name = Convert.ToString(row["name"]);
                    description.Columns.First(c => string.Equals(c.UnquotedName, name, StringComparison.OrdinalIgnoreCase)).IsPrimaryKey = true;
                }
            }
            return description;
        }

        public IList<string> GetScopeTables(string scopeName)
        {
            if (!TableExists(ScopeTable))
            {
                return null;
            }
            var tables = Scalar("SELECT tables FROM " + Quote(ScopeTable) + " WHERE scope_name = @p0", scopeName) as string;
            return tables == null ? null : tables.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
        }

        #endregion

        #region Provisioning

        public void CreateStore()
        {
            if (!IsStoreProvisioned)
            {
                Execute("CREATE TABLE " + Quote(StoreTable) + " (replica_id nvarchar(36) NOT NULL, tick bigint NOT NULL, applying_peer nvarchar(36) NULL)");
                Execute("INSERT INTO " + Quote(StoreTable) + " (replica_id, tick, applying_peer) VALUES (@p0, 0, NULL)", Guid.NewGuid().ToString());
            }
            if (!TableExists(ScopeTable))
            {
                Execute("CREATE TABLE " + Quote(ScopeTable) + " (scope_name nvarchar(100) NOT NULL PRIMARY KEY, tables ntext NOT NULL)");
            }
            if (!TableExists(AnchorTable))
            {
                Execute("CREATE TABLE " + Quote(AnchorTable) + " (scope_name nvarchar(100) NOT NULL, peer_id nvarchar(36) NOT NULL, anchor bigint NOT NULL, PRIMARY KEY (scope_name, peer_id))");
            }
        }

        /// <summary>
        /// Starts tracking a table: its tracking table, the triggers that fill it, and one
        /// tracking row for each row already there.
        /// </summary>
        public void TrackTable(DbSyncTableDescription table)
        {
            // Rows are tracked here by triggers on the synchronized table. SQL Server Compact has
            // no triggers, and the library provider relies on that engine's built-in change
            // tracking instead.
            var name = table.UnquotedGlobalName;
            var tracking = TrackingTable(name);
            var keys = table.PkColumns.ToList();
            var keyList = string.Join(", ", keys.Select(k => Quote(k.UnquotedName)));
            if (!TableExists(tracking))
            {
                Execute("CREATE TABLE " + Quote(tracking) + " (" +
                        string.Join(", ", keys.Select(k => Quote(k.UnquotedName) + " " + k.Type + " NOT NULL")) +
                        ", sync_version bigint NOT NULL, sync_create_version bigint NOT NULL, sync_tombstone int NOT NULL, sync_from_peer nvarchar(36) NULL, PRIMARY KEY (" + keyList + "))");
            }
            var store = Quote(StoreTable);
            Func<string, string> keyValues = row => string.Join(", ", keys.Select(k => row + "." + Quote(k.UnquotedName)));
            Func<string, string> createVersion = row => "COALESCE((SELECT sync_create_version FROM " + Quote(tracking) + " WHERE " +
                string.Join(" AND ", keys.Select(k => Quote(k.UnquotedName) + " = " + row + "." + Quote(k.UnquotedName))) + "), tick)";
            var insert = "INSERT OR REPLACE INTO " + Quote(tracking) + " (" + keyList + ", sync_version, sync_create_version, sync_tombstone, sync_from_peer) ";
            Execute("CREATE TRIGGER IF NOT EXISTS " + Quote(tracking + "_insert") + " AFTER INSERT ON " + Quote(name) + " BEGIN " +
                    "UPDATE " + store + " SET tick = tick + 1; " +
                    insert + "SELECT " + keyValues("NEW") + ", tick, tick, 0, applying_peer FROM " + store + "; END;");
            Execute("CREATE TRIGGER IF NOT EXISTS " + Quote(tracking + "_update") + " AFTER UPDATE ON " + Quote(name) + " BEGIN " +
                    "UPDATE " + store + " SET tick = tick + 1; " +
                    insert + "SELECT " + keyValues("NEW") + ", tick, " + createVersion("NEW") + ", 0, applying_peer FROM " + store + "; END;");
            Execute("CREATE TRIGGER IF NOT EXISTS " + Quote(tracking + "_delete") + " AFTER DELETE ON " + Quote(name) + " BEGIN " +
                    "UPDATE " + store + " SET tick = tick + 1; " +
                    insert + "SELECT " + keyValues("OLD") + ", tick, " + createVersion("OLD") + ", 1, applying_peer FROM " + store + "; END;");

            Execute("UPDATE " + store + " SET tick = tick + 1");
            Execute("INSERT OR IGNORE INTO " + Quote(tracking) + " (" + keyList + ", sync_version, sync_create_version, sync_tombstone, sync_from_peer) " +
                    "SELECT " + string.Join(", ", keys.Select(k => "t." + Quote(k.UnquotedName))) + ", s.tick, s.tick, 0, NULL FROM " + Quote(name) + " t, " + store + " s");
        }

        public void UntrackTable(string table)
        {
            var tracking = TrackingTable(table);
            foreach (var suffix in new[] { "_insert", "_update", "_delete" })
            {
                Execute("DROP TRIGGER IF EXISTS " + Quote(tracking + suffix));
            }
            Execute("DROP TABLE IF EXISTS " + Quote(tracking));
        }

        #endregion

        #region Anchors

        public long GetAnchor(string scopeName, Guid peer)
        {
            var anchor = Scalar("SELECT anchor FROM " + Quote(AnchorTable) + " WHERE scope_name = @p0 AND peer_id = @p1", scopeName, peer.ToString());
            return anchor == null || anchor is DBNull ? 0 : Convert.ToInt64(anchor);
        }

        public void SetAnchor(string scopeName, Guid peer, long anchor)
        {
            Execute("INSERT OR REPLACE INTO " + Quote(AnchorTable) + " (scope_name, peer_id, anchor) VALUES (@p0, @p1, @p2)", scopeName, peer.ToString(), anchor);
        }

        #endregion
    }
}
