using System;

namespace SELVEREN.Common.Data
{
    /// <summary>
    /// Base of the errors a database reports; <see cref="SqlCe.SqlCeErrorHandler"/> picks the subclass.
    /// </summary>
    public class DatabaseException : Exception
    {
        public DatabaseException()
        {
        }

        public DatabaseException(string message)
            : base(message)
        {
        }

        public DatabaseException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
