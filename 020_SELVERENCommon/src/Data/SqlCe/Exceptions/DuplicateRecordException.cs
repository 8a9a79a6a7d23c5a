using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    /// <summary>
    /// A record with the same key already exists.
    /// </summary>
    public class DuplicateRecordException : DatabaseException
    {
        public DuplicateRecordException(string message)
            : base(message)
        {
        }

        public DuplicateRecordException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
