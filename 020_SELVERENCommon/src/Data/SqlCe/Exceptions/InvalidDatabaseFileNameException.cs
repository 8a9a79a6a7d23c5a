/*
 * A DatabaseException subtype that only passes a message and an optional inner exception to its
 * base; it adds no members.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    public class InvalidDatabaseFileNameException : DatabaseException
    {
        public InvalidDatabaseFileNameException(string message) : base(message)
        {
        }

        public InvalidDatabaseFileNameException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
