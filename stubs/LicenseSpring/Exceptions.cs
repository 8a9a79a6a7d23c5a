// Stand-in for the LicenseSpring .NET SDK's exceptions, as 029 LanviNia catches them.
using System;

namespace LicenseSpring
{
    public class LicenseSpringException : Exception
    {
        public LicenseSpringException() : base("The licence server refused the request.") { }
        public LicenseSpringException(string message) : base(message) { }
    }

    public class NetworkException : LicenseSpringException { public NetworkException() : base("The licence server cannot be reached.") { } }
    public class LicenseActivationException : LicenseSpringException { public LicenseActivationException(string message) : base(message) { } }
    public class LicenseNotFoundException : LicenseSpringException { public LicenseNotFoundException() : base("Licence not found.") { } }
    public class LicenseInactiveException : LicenseSpringException { }
    public class LicenseDeletedException : LicenseSpringException { }
    public class LicenseDisabledException : LicenseSpringException { }
    public class LicenseExpiredException : LicenseSpringException { }
    public class TrialLicenseExpiredException : LicenseSpringException { }
}
