namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// File open modes for a SQL Server Compact database.
    /// </summary>
    public enum SqlCeFileMode
    {
        ReadWrite = 0,
        ReadOnly,
        Exclusive,
        SharedRead,

        // Names the callers also use for opening a database to read and write.
        Normal = ReadWrite,
        Read = ReadWrite,
        AllMemory = ReadWrite,
        Unprotected = ReadWrite,
    }
}
