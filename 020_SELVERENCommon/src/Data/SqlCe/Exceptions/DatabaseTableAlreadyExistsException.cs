/*
 * Exception for creating a table that already exists, produced by the SQL CE error mapper from an
 * HRESULT-derived code; both constructors pass straight to DatabaseException.
 */
using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions {

    public class DatabaseTableAlreadyExistsException : DatabaseException {

        public DatabaseTableAlreadyExistsException(string message)
            : base(message) {
        }

        public DatabaseTableAlreadyExistsException(string message, Exception innerException)
            : base(message, innerException) {
        }
    }
}
