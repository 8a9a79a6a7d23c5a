/*
 * A DatabaseException subtype with no members of its own; both constructors hand the message and
 * optional inner exception to the base.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions {
    public class UnknownDatabaseFileFormatException : DatabaseException
    {
        public UnknownDatabaseFileFormatException(string message)
            : base(message)
        {}

        public UnknownDatabaseFileFormatException(string message, Exception innerException)
            : base(message, innerException)
        {}
    }
}
