/*
 * Exception for a database connection that is not open, a kind of DatabaseException carrying a
 * message and, optionally, the exception that caused it.
 */
using System;

namespace SELVEREN.Common.Data
{
    public class DatabaseConnectionNotOpenException : DatabaseException
    {
        public DatabaseConnectionNotOpenException(string message) : base(message)
        {
        }

        public DatabaseConnectionNotOpenException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
