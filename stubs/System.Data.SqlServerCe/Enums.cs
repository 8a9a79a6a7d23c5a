// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// the option enumerations the program passes to commands, result sets and transactions.
using System;

namespace System.Data.SqlServerCe
{
    public enum CommitMode
    {
        Deferred = 0,
        Immediate = 1,
        Default = Deferred,
    }

    [Flags]
    public enum DbRangeOptions
    {
        InclusiveStart = 0,
        InclusiveEnd = 0,
        Default = 0,
        ExclusiveStart = 1,
        ExclusiveEnd = 2,
        Match = 4,
        Prefix = 8,
        ExcludeNulls = 16,
    }

    public enum DbSeekOptions
    {
        FirstEqual = 0,
        LastEqual = 1,
        AfterEqual = 2,
        After = 3,
        BeforeEqual = 4,
        Before = 5,
    }

    [Flags]
    public enum ResultSetOptions
    {
        None = 0,
        Updatable = 1,
        Scrollable = 2,
        Sensitive = 4,
        Insensitive = 8,
    }

    public enum DbInsertOptions
    {
        KeepCurrentPosition = 0,
        PositionOnInsertedRow = 1,
    }
}
