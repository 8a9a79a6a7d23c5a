/*
 * A DatabaseException subtype with the three usual constructors; the SqlCe schema loader wraps a
 * failing query's translated error in it and names that query in the message.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    public class SqlCeSchemaUpdateException : DatabaseException
    {
        public SqlCeSchemaUpdateException()
        {
        }

        public SqlCeSchemaUpdateException(string message)
            : base(message)
        {
        }

        public SqlCeSchemaUpdateException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
