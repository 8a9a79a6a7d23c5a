/*
 * A DatabaseException subtype whose two constructors pass the message, and optionally an inner
 * exception, straight to the base.
 */
using System;

namespace SELVEREN.Common.Data
{
    public class DatabaseFileAlreadyExistsException : DatabaseException
    {
        public DatabaseFileAlreadyExistsException(string message)
            : base(message)
        {
        }

        public DatabaseFileAlreadyExistsException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
