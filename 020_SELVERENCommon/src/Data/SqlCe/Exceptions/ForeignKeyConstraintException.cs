using System;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    /// <summary>
    /// Exception that is thrown when there is a foreign key constraint violation.
    /// </summary>
    public class ForeignKeyConstraintException : DatabaseException
    {
        /// <summary>
        /// Initializes a new instance of <see cref="ForeignKeyConstraintException"/>.
        /// </summary>
        public ForeignKeyConstraintException(string message) : base(message) { }

        /// <summary>
        /// Initializes a new instance of <see cref="ForeignKeyConstraintException"/>.
        /// </summary>
        /// <param name="message"></param>
        /// <param name="innerException"></param>
        public ForeignKeyConstraintException(string message, Exception innerException) : base(message, innerException) { }
    }
}
