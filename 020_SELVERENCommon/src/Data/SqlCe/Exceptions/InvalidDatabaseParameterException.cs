/*
 * DatabaseException subtype with no members of its own; both constructors pass the message, and
 * any inner exception, to the base.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    public class InvalidDatabaseParameterException : DatabaseException
    {
        public InvalidDatabaseParameterException(string message)
            : base(message)
        { }

        public InvalidDatabaseParameterException(string message, Exception innerException)
            : base(message, innerException)
        { }
    }
}
