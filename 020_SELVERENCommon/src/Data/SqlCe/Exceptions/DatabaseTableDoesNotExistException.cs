/*
 * A DatabaseException subtype that only forwards a message, and optionally an inner exception, to
 * the base constructors.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions {
    public class DatabaseTableDoesNotExistException : DatabaseException
    {

        public DatabaseTableDoesNotExistException(string message)
            : base(message)
        {}

        public DatabaseTableDoesNotExistException(string message, Exception innerException)
            : base(message, innerException)
        {}
    }
}
