// Stand-in for the Sync Framework provider of SQL Server Compact
// (Microsoft.Synchronization.Data.SqlServerCe): provisioning of a scope and row-level sync.
// A row changed on both sides since the two replicas last synchronized is a conflict, raised
// through ApplyChangeFailed on the replica that applies the incoming change.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlServerCe;
using System.Linq;
using Microsoft.Synchronization;
using Microsoft.Synchronization.Data;

namespace Microsoft.Synchronization.Data.SqlServerCe
{
    public static class SqlCeSyncDescriptionBuilder
    {
        public static DbSyncTableDescription GetDescriptionForTable(string tableName, SqlCeConnection connection)
        {
            // The stub fills in only each column's name, its declared type and its key flag. The
            // library's column description also carries details such as size and nullability.
            return new SyncStore(connection, null).DescribeTable(tableName);
        }

        /// <summary>
        /// The description of a provisioned scope; throws if the scope is not there.
        /// </summary>
        public static DbSyncScopeDescription GetDescriptionForScope(string scopeName, string objectPrefix, SqlCeConnection connection)
        {
            var store = new SyncStore(connection, objectPrefix);
            var tables = store.GetScopeTables(scopeName);
            if (tables == null)
            {
                throw new InvalidOperationException("The scope " + scopeName + " does not exist.");
            }
            var description = new DbSyncScopeDescription(scopeName);
            foreach (var table in tables)
            {
                description.Tables.Add(store.DescribeTable(table));
            }
            return description;
        }
    }

    public class SqlCeSyncScopeProvisioning
    {
        private readonly SqlCeConnection _connection;
        private readonly DbSyncScopeDescription _scopeDescription;
        private DbSyncCreationOption _createTableDefault = DbSyncCreationOption.CreateOrUseExisting;

        public SqlCeSyncScopeProvisioning(SqlCeConnection connection, DbSyncScopeDescription scopeDescription)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (scopeDescription == null)
            {
                throw new ArgumentNullException("scopeDescription");
            }
            _connection = connection;
            _scopeDescription = scopeDescription;
        }

        public string ObjectPrefix { get; set; }

        public string ScopeName
        {
            get { return _scopeDescription.ScopeName; }
        }

        public void SetCreateTableDefault(DbSyncCreationOption option)
        {
            _createTableDefault = option;
        }

        public bool ScopeExists(string scopeName)
        {
            return new SyncStore(_connection, ObjectPrefix).GetScopeTables(scopeName) != null;
        }

        /// <summary>
        /// Creates the scope's metadata and starts tracking its tables, which must exist (tables
        /// are not created by this stand-in).
        /// </summary>
        public void Apply()
        {
            var store = new SyncStore(_connection, ObjectPrefix);
            foreach (var table in _scopeDescription.Tables)
            {
                if (!store.TableExists(table.UnquotedGlobalName) && _createTableDefault != DbSyncCreationOption.Skip)
                {
                    throw new NotSupportedException("The table " + table.UnquotedGlobalName + " must exist before it is provisioned.");
                }
            }
            using (var transaction = _connection.BeginTransaction())
            {
                store.CreateStore();
                foreach (var table in _scopeDescription.Tables)
                {
                    store.TrackTable(table);
                }
                // INSERT OR REPLACE means a second Apply under the same scope name overwrites that
                // scope's table list. The library's Apply instead throws when the scope already
                // exists, so callers there check ScopeExists first.
                store.Execute("INSERT OR REPLACE INTO " + SyncStore.Quote(store.ScopeTable) + " (scope_name, tables) VALUES (@p0, @p1)",
                              ScopeName, string.Join("\n", _scopeDescription.Tables.Select(t => t.UnquotedGlobalName)));
                transaction.Commit();
            }
        }
    }

    public class SqlCeSyncScopeDeprovisioning
    {
        private readonly SqlCeConnection _connection;

        public SqlCeSyncScopeDeprovisioning(SqlCeConnection connection)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            _connection = connection;
        }

        public string ObjectPrefix { get; set; }

        public void DeprovisionScope(string scopeName)
        {
            var store = new SyncStore(_connection, ObjectPrefix);
            var tables = store.GetScopeTables(scopeName);
            if (tables == null)
            {
                return;
            }
            using (var transaction = _connection.BeginTransaction())
            {
                foreach (var table in tables)
                {
                    store.UntrackTable(table);
                }
                store.Execute("DELETE FROM " + SyncStore.Quote(store.ScopeTable) + " WHERE scope_name = @p0", scopeName);
                store.Execute("DELETE FROM " + SyncStore.Quote(store.AnchorTable) + " WHERE scope_name = @p0", scopeName);
                transaction.Commit();
            }
        }

        /// <summary>
        /// Removes the store-level metadata, with whatever scopes remain.
        /// </summary>
        public void DeprovisionStore()
        {
            var store = new SyncStore(_connection, ObjectPrefix);
            if (store.TableExists(store.ScopeTable))
            {
                foreach (DataRow row in store.Query(store.ScopeTable, "SELECT scope_name FROM " + SyncStore.Quote(store.ScopeTable)).Rows)
                {
                    DeprovisionScope(Convert.ToString(row[0]));
                }
            }
            store.Execute("DROP TABLE IF EXISTS " + SyncStore.Quote(store.AnchorTable));
            store.Execute("DROP TABLE IF EXISTS " + SyncStore.Quote(store.ScopeTable));
            store.Execute("DROP TABLE IF EXISTS " + SyncStore.Quote(store.StoreTable));
        }
    }

    public class SqlCeSyncProvider : KnowledgeSyncProvider
    {
        private readonly SyncStore _store;

        public SqlCeSyncProvider(string scopeName, SqlCeConnection connection, string objectPrefix)
        {
            if (string.IsNullOrEmpty(scopeName))
            {
                throw new ArgumentNullException("scopeName");
            }
            ScopeName = scopeName;
            _store = new SyncStore(connection, objectPrefix);
        }

        public event EventHandler<DbApplyChangeFailedEventArgs> ApplyChangeFailed;

        public string ScopeName { get; private set; }

        public override Guid ReplicaId
        {
            get
            {
                if (!_store.IsStoreProvisioned)
                {
                    throw new InvalidOperationException("The database is not provisioned for synchronization.");
                }
                return _store.ReplicaId;
            }
        }

        private sealed class RowChange
        {
            public DbSyncTableDescription Table;
            public object[] Keys;
            public bool IsTombstone;
            public bool IsInsert;
            public DataTable Row;
        }

        /// <summary>
        /// Changed and inserted rows in the scope's table order, then deleted rows in the reverse
        /// order, so parents come before their children.
        /// </summary>
        public override ChangeBatch GetChangeBatch(Guid destinationReplicaId)
        {
            // This stub picks changes by a per-peer counter anchor and returns every pending
            // change in one batch. The library's knowledge-based provider compares sync knowledge
            // instead and splits changes into batches of a requested size.
            var anchor = _store.GetAnchor(ScopeName, destinationReplicaId);
            var tick = _store.Tick;
            var upserts = new List<object>();
            var deletes = new List<object>();
            foreach (var table in GetTables())
            {
                var keys = table.PkColumns.Select(k => k.UnquotedName).ToList();
                var tracking = _store.Query(table.UnquotedGlobalName,
                    "SELECT * FROM " + SyncStore.Quote(_store.TrackingTable(table.UnquotedGlobalName)) +
                    " WHERE sync_version > @p0 AND (sync_from_peer IS NULL OR sync_from_peer <> @p1) ORDER BY sync_version",
                    anchor, destinationReplicaId.ToString());
                var tableDeletes = new List<object>();
                foreach (DataRow trackingRow in tracking.Rows)
                {
                    var change = new RowChange
                    {
                        Table = table,
                        Keys = keys.Select(k => trackingRow[k]).ToArray(),
                        IsTombstone = Convert.ToInt64(trackingRow["sync_tombstone"]) != 0,
                        IsInsert = Convert.ToInt64(trackingRow["sync_create_version"]) > anchor,
                    };
                    if (change.IsTombstone)
                    {
                        change.Row = KeyRow(table, change.Keys);
                        tableDeletes.Add(change);
                        continue;
                    }
                    change.Row = ReadRow(table, change.Keys);
                    if (change.Row.Rows.Count > 0)
                    {
                        upserts.Add(change);
                    }
                }
                deletes.InsertRange(0, tableDeletes);
            }
            return new ChangeBatch(ReplicaId, tick, upserts.Concat(deletes).ToList());
        }

        public override void ProcessChangeBatch(ChangeBatch batch, SyncSessionContext context)
        {
            var anchor = _store.GetAnchor(ScopeName, batch.SourceReplicaId);
            var transaction = _store.Connection.BeginTransaction();
            try
            {
                _store.SetApplyingPeer(batch.SourceReplicaId);
                foreach (RowChange change in batch.Changes)
                {
                    ThrowIfCanceled(context);
                    ProcessChange(change, anchor, batch.SourceReplicaId, context);
                    ThrowIfCanceled(context);
                    context.ReportChangeProcessed();
                }
                _store.SetApplyingPeer(null);
                transaction.Commit();
            }
            catch (Exception)
            {
                transaction.Rollback();
                throw;
            }
        }

        public override void CommitChangeBatch(ChangeBatch batch, Guid destinationReplicaId)
        {
            _store.SetAnchor(ScopeName, destinationReplicaId, batch.SourceTick);
        }

        private void ProcessChange(RowChange change, long anchor, Guid source, SyncSessionContext context)
        {
            var table = change.Table;
            var tracking = _store.Query(table.UnquotedGlobalName,
                "SELECT * FROM " + SyncStore.Quote(_store.TrackingTable(table.UnquotedGlobalName)) + " WHERE " + KeyCondition(table, 0), change.Keys);
            var localRow = ReadRow(table, change.Keys);
            var localChanged = tracking.Rows.Count > 0
                               && Convert.ToInt64(tracking.Rows[0]["sync_version"]) > anchor
                               && !string.Equals(Convert.ToString(tracking.Rows[0]["sync_from_peer"]), source.ToString(), StringComparison.OrdinalIgnoreCase);
            if (!localChanged)
            {
                Apply(change, localRow, context);
                return;
            }

            var localDeleted = Convert.ToInt64(tracking.Rows[0]["sync_tombstone"]) != 0;
            if (!localDeleted && !change.IsTombstone && RowsEqual(localRow, change.Row))
            {
                // The same row on both sides: nothing to resolve, and nothing to send back.
                _store.Execute("UPDATE " + SyncStore.Quote(_store.TrackingTable(table.UnquotedGlobalName)) + " SET sync_from_peer = @p0 WHERE " + KeyCondition(table, 1),
                               new object[] { source.ToString() }.Concat(change.Keys).ToArray());
                return;
            }

            DbConflictType type;
            if (localDeleted)
            {
                type = change.IsTombstone ? DbConflictType.LocalDeleteRemoteDelete : DbConflictType.LocalDeleteRemoteUpdate;
            }
            else if (change.IsTombstone)
            {
                type = DbConflictType.LocalUpdateRemoteDelete;
            }
            else
            {
                type = change.IsInsert && Convert.ToInt64(tracking.Rows[0]["sync_create_version"]) > anchor
                    ? DbConflictType.LocalInsertRemoteInsert
                    : DbConflictType.LocalUpdateRemoteUpdate;
            }
            var action = RaiseConflict(new DbSyncConflict(type, localDeleted ? KeyRow(table, change.Keys) : localRow, change.Row, null), context);
            // The library's ApplyAction also offers RetryApplyingRow and RetryNextSync. This stub
            // knows only Continue and RetryWithForceWrite, and Continue leaves the local row as it
            // is.
            if (action == ApplyAction.RetryWithForceWrite)
            {
                Apply(change, localRow, null);
            }
        }

        /// <summary>
        /// Writes the change; an engine error is reported as an ErrorsOccurred conflict (with
        /// a <paramref name="context"/>) and the row is written again if asked to.
        /// </summary>
        private void Apply(RowChange change, DataTable localRow, SyncSessionContext context)
        {
            try
            {
                Write(change, localRow.Rows.Count > 0);
            }
            catch (SqlCeException exception)
            {
                if (context == null)
                {
                    throw;
                }
                var action = RaiseConflict(new DbSyncConflict(DbConflictType.ErrorsOccurred, localRow, change.Row, exception.Message), context);
                if (action == ApplyAction.RetryWithForceWrite)
                {
                    Write(change, ReadRow(change.Table, change.Keys).Rows.Count > 0);
                }
                else
                {
                    context.ReportChangeSkipped();
                }
            }
        }

        private void Write(RowChange change, bool exists)
        {
            var table = change.Table;
            var name = SyncStore.Quote(table.UnquotedGlobalName);
            if (change.IsTombstone)
            {
                _store.Execute("DELETE FROM " + name + " WHERE " + KeyCondition(table, 0), change.Keys);
                return;
            }
            var row = change.Row.Rows[0];
            var columns = change.Row.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToList();
            if (exists)
            {
                var values = columns.Where(c => !IsKey(table, c)).ToList();
                if (values.Count == 0)
                {
                    return;
                }
                var parameters = values.Select(c => row[c]).Concat(change.Keys).ToArray();
                _store.Execute("UPDATE " + name + " SET " + string.Join(", ", values.Select((c, i) => SyncStore.Quote(c) + " = @p" + i)) +
                               " WHERE " + KeyCondition(table, values.Count), parameters);
            }
            else
            {
                _store.Execute("INSERT INTO " + name + " (" + string.Join(", ", columns.Select(SyncStore.Quote)) + ") VALUES (" +
                               string.Join(", ", columns.Select((c, i) => "@p" + i)) + ")", columns.Select(c => row[c]).ToArray());
            }
        }

        private ApplyAction RaiseConflict(DbSyncConflict conflict, SyncSessionContext context)
        {
            context.ReportConflict();
            var e = new DbApplyChangeFailedEventArgs(conflict);
            var handler = ApplyChangeFailed;
            if (handler != null)
            {
                handler(this, e);
            }
            return e.Action;
        }

        private static void ThrowIfCanceled(SyncSessionContext context)
        {
            if (context.IsCanceled)
            {
                throw new SyncAbortedException();
            }
        }

        private IEnumerable<DbSyncTableDescription> GetTables()
        {
            var tables = _store.GetScopeTables(ScopeName);
            if (tables == null)
            {
                throw new InvalidOperationException("The scope " + ScopeName + " is not provisioned.");
            }
            return tables.Select(_store.DescribeTable).ToList();
        }

        private DataTable ReadRow(DbSyncTableDescription table, object[] keys)
        {
            return _store.Query(table.UnquotedGlobalName, "SELECT * FROM " + SyncStore.Quote(table.UnquotedGlobalName) + " WHERE " + KeyCondition(table, 0), keys);
        }

        private static DataTable KeyRow(DbSyncTableDescription table, object[] keys)
        {
            var row = new DataTable(table.UnquotedGlobalName);
            var pk = table.PkColumns;
            for (int i = 0; i < pk.Count; i++)
            {
                row.Columns.Add(pk[i].UnquotedName, keys[i] == null ? typeof(object) : keys[i].GetType());
            }
            row.Rows.Add(keys);
            return row;
        }

        private static string KeyCondition(DbSyncTableDescription table, int firstParameter)
        {
            return string.Join(" AND ", table.PkColumns.Select((k, i) => SyncStore.Quote(k.UnquotedName) + " = @p" + (firstParameter + i)));
        }

        private static bool IsKey(DbSyncTableDescription table, string column)
        {
            return table.PkColumns.Any(k => string.Equals(k.UnquotedName, column, StringComparison.OrdinalIgnoreCase));
        }

        private static bool RowsEqual(DataTable local, DataTable remote)
        {
            if (local.Rows.Count == 0 || remote.Rows.Count == 0)
            {
                return false;
            }
            foreach (DataColumn column in remote.Columns)
            {
                if (!local.Columns.Contains(column.ColumnName))
                {
                    return false;
                }
                var a = local.Rows[0][column.ColumnName];
                var b = remote.Rows[0][column.ColumnName];
                var bytesA = a as byte[];
                var bytesB = b as byte[];
                if (bytesA != null && bytesB != null ? !bytesA.SequenceEqual(bytesB) : !Equals(a, b))
                {
                    return false;
                }
            }
            return true;
        }
    }
}
