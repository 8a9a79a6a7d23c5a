/*
 * Marker subtype of DatabaseException; its two constructors forward the message, and optionally an
 * inner exception, to the base.
 */
using System;
using SELVEREN.Common.Data.SqlCe;

namespace SELVEREN.Common.Data.SqlCe.Exceptions
{
    public class NullColumnInvalidException : DatabaseException
    {
        public NullColumnInvalidException(string message) : base(message) { }

        public NullColumnInvalidException(string message, Exception innerException)
            : base(message, innerException) { }

    }
}
