/*
 * A separate DatabaseException type, carrying a message and an optional inner exception, that
 * callers can catch apart from other database errors.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    public class DatabaseFileSharingException : DatabaseException
    {
        public DatabaseFileSharingException(string message)
            : base(message)
        {
        }

        public DatabaseFileSharingException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
