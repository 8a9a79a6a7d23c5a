// Stand-in for System.Devices.RapiException of the RAPI device access library: a failed call on the
// (simulated) handheld, e.g. one made after the device was disconnected.
namespace System.Devices
{
    public class RapiException : Exception
    {
        public RapiException(string message) : base(message) { }

        public RapiException(string message, Exception innerException) : base(message, innerException) { }
    }
}
