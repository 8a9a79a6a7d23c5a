// Stand-in for the Sync Framework database types (Microsoft.Synchronization.Data): what a scope
// holds, and how a row that cannot be applied is reported and resolved.
using System;
using System.Collections.ObjectModel;
using System.Data;

namespace Microsoft.Synchronization.Data
{
    public enum DbSyncCreationOption
    {
        Skip,
        Create,
        CreateOrUseExisting,
    }

    public enum DbConflictType
    {
        ErrorsOccurred,
        LocalUpdateRemoteUpdate,
        LocalUpdateRemoteDelete,
        LocalDeleteRemoteUpdate,
        LocalInsertRemoteInsert,
        LocalDeleteRemoteDelete,
    }

    /// <summary>
    /// Continue keeps the row of the replica that reported the conflict; RetryWithForceWrite
    /// writes the incoming change over it.
    /// </summary>
    public enum ApplyAction
    {
        Continue,
        RetryWithForceWrite,
    }

    public class DbSyncColumnDescription
    {
        public DbSyncColumnDescription(string unquotedName, string type)
        {
            UnquotedName = unquotedName;
            Type = type;
        }

        public string UnquotedName { get; private set; }

        /// <summary>
        /// The column's declared type, as the database states it.
        /// </summary>
        public string Type { get; set; }

        public bool IsPrimaryKey { get; set; }
    }

    public class DbSyncTableDescription
    {
        public DbSyncTableDescription(string unquotedGlobalName)
        {
            UnquotedGlobalName = unquotedGlobalName;
            Columns = new Collection<DbSyncColumnDescription>();
        }

        public string UnquotedGlobalName { get; private set; }

        public Collection<DbSyncColumnDescription> Columns { get; private set; }

        public Collection<DbSyncColumnDescription> PkColumns
        {
            get
            {
                var keys = new Collection<DbSyncColumnDescription>();
                foreach (var column in Columns)
                {
                    if (column.IsPrimaryKey)
                    {
                        keys.Add(column);
                    }
                }
                return keys;
            }
        }
    }

    public class DbSyncScopeDescription
    {
        public DbSyncScopeDescription(string scopeName)
        {
            ScopeName = scopeName;
            Tables = new Collection<DbSyncTableDescription>();
        }

        public string ScopeName { get; private set; }

        public Collection<DbSyncTableDescription> Tables { get; private set; }
    }

    /// <summary>
    /// A row that could not be applied: the replica's own row (LocalChange) and the incoming one
    /// (RemoteChange), each a one-row table named like the synchronized table. A deleted row
    /// holds only its key.
    /// </summary>
    public class DbSyncConflict
    {
        public DbSyncConflict(DbConflictType type, DataTable localChange, DataTable remoteChange, string errorMessage)
        {
            Type = type;
            LocalChange = localChange;
            RemoteChange = remoteChange;
            ErrorMessage = errorMessage;
        }

        public DbConflictType Type { get; private set; }

        public DataTable LocalChange { get; private set; }

        public DataTable RemoteChange { get; private set; }

        public string ErrorMessage { get; private set; }
    }

    public class DbApplyChangeFailedEventArgs : EventArgs
    {
        public DbApplyChangeFailedEventArgs(DbSyncConflict conflict)
        {
            Conflict = conflict;
            Action = ApplyAction.Continue;
        }

        public DbSyncConflict Conflict { get; private set; }

        public ApplyAction Action { get; set; }
    }
}
