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
    }
}
