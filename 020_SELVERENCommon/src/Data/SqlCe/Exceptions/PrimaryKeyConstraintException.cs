/*
 * A separate DatabaseException type, carrying a message and an optional inner exception, that
 * callers can catch apart from other database errors.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    public class PrimaryKeyConstraintException : DatabaseException
    {
        public PrimaryKeyConstraintException(string message)
            : base(message)
        {
        }

        public PrimaryKeyConstraintException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
