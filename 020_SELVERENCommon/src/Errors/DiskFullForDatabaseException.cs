/*
 * A DatabaseException subtype for a full disk under the database; its constructors forward message
 * and inner exception unchanged, so catching DatabaseException also catches this.
 */
using System;
using SELVEREN.Common.Data;

namespace SELVEREN.Common.Errors
{
    /// <summary>
    /// The disk holding the database is full.
    /// </summary>
    public class DiskFullForDatabaseException : DatabaseException
    {
        public DiskFullForDatabaseException(string message)
            : base(message)
        {
        }

        public DiskFullForDatabaseException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
