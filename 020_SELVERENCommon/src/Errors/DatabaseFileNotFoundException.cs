/*
 * A DatabaseException subtype for a missing database file; both constructors pass message and
 * inner exception straight to the base, so a handler for DatabaseException catches it too.
 */
using System;
using SELVEREN.Common.Data;

namespace SELVEREN.Common.Errors
{
    /// <summary>
    /// The database file does not exist.
    /// </summary>
    public class DatabaseFileNotFoundException : DatabaseException
    {
        public DatabaseFileNotFoundException(string message)
            : base(message)
        {
        }

        public DatabaseFileNotFoundException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
