/*
 * A plain exception type with the three standard constructors and no members of its own.
 */
using System;

namespace SELVEREN.Common.Licensing
{
    public class LicenseResponseException : Exception
    {
        public LicenseResponseException() : base() {}
        public LicenseResponseException(string message) : base(message) { }
        public LicenseResponseException(string message, Exception innerException) : base(message, innerException) { }
    }
}
