// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// the engine's exception. SQLite errors are given the native error numbers (or HResults) that
// SQL Server Compact reports for the same fault, so callers can tell the faults apart as before.
using System;
using System.Data.SQLite;
using System.IO;

namespace System.Data.SqlServerCe
{
    [Serializable]
    public class SqlCeException : SystemException
    {
        // Native error numbers of SQL Server Compact.
        internal const int NullNotAllowed = 25005;
        internal const int InvalidPath = 25009;
        internal const int UnknownFileFormat = 25011;
        internal const int DuplicateValue = 25016;
        internal const int ForeignKeyViolation = 25025;
        internal const int DiskFull = 25037;
        internal const int FileNotFound = 25046;
        internal const int LockTimeout = 25090;
        internal const int FileAlreadyExists = 25114;
        internal const int UnknownIndex = 25064;
        internal const int NoCurrentRow = 25050;
        internal const int ParseError = 25501;

        // OLE DB HResults reported with native error 0.
        internal const int NoSuchTable = unchecked((int)0x80040E37);
        internal const int TableExists = unchecked((int)0x80040E3F);
        private const int GenericFailure = unchecked((int)0x80004005);

        internal SqlCeException(string message, int nativeError, int hResult, Exception innerException)
            : base(message, innerException)
        {
            NativeError = nativeError;
            HResult = hResult;
        }

        internal SqlCeException(string message, int nativeError)
            : this(message, nativeError, GenericFailure, null)
        {
        }

        /// <summary>
        /// NativeError is a plain property here, and this exception has no Errors collection,
        /// unlike SQL Server Compact's, which carries a SqlCeErrorCollection.
        /// </summary>
        public int NativeError { get; private set; }

        public override string Source
        {
            get { return "SQL Server Compact ADO.NET Data Provider"; }
        }

        /// <summary>
        /// Wraps an error of the SQLite engine with the number SQL Server Compact gives the same fault.
        /// </summary>
        internal static SqlCeException From(SQLiteException exception)
        {
            // The message keeps SQLite's own wording, so only NativeError and HResult match SQL
            // Server Compact, not the text a caller sees.
            var message = exception.Message ?? string.Empty;
            var text = message.ToLowerInvariant();
            if (text.Contains("no such table"))
            {
                return new SqlCeException(message, 0, NoSuchTable, exception);
            }
            if (text.Contains("already exists"))
            {
                return new SqlCeException(message, 0, TableExists, exception);
            }
            if (text.Contains("unique constraint") || text.Contains("primary key constraint") || text.Contains("is not unique"))
            {
                return new SqlCeException(message, DuplicateValue, GenericFailure, exception);
            }
            if (text.Contains("foreign key constraint"))
            {
                return new SqlCeException(message, ForeignKeyViolation, GenericFailure, exception);
            }
            if (text.Contains("not null constraint"))
            {
                return new SqlCeException(message, NullNotAllowed, GenericFailure, exception);
            }
            switch (exception.ResultCode)
            {
                case SQLiteErrorCode.NotADb:
                    return new SqlCeException(message, UnknownFileFormat, GenericFailure, exception);
                case SQLiteErrorCode.CantOpen:
                    return new SqlCeException(message, FileNotFound, GenericFailure, exception);
                case SQLiteErrorCode.Full:
                    return new SqlCeException(message, DiskFull, GenericFailure, exception);
                case SQLiteErrorCode.Busy:
                case SQLiteErrorCode.Locked:
                    return new SqlCeException(message, LockTimeout, GenericFailure, exception);
                default:
                    return new SqlCeException(message, ParseError, GenericFailure, exception);
            }
        }

        internal static SqlCeException FileMissing(string fileName)
        {
            var directory = Path.GetDirectoryName(Path.GetFullPath(fileName));
            if (!Directory.Exists(directory))
            {
                return new SqlCeException("The path is not valid. Check the directory for the database. [ Path = " + fileName + " ]", InvalidPath);
            }
            return new SqlCeException("The database file cannot be found. Check the path to the database. [ Data Source = " + fileName + " ]", FileNotFound);
        }
    }
}
