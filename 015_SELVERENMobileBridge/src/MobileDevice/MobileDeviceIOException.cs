using System;
using System.Runtime.Serialization;
using SELVEREN.MobileBridge.Rapi;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// A failed file, folder or copy operation on the device. Callers handle it as a failure to
    /// communicate with the device, with the other RAPI errors.
    /// </summary>
    public class MobileDeviceIOException : JSRapiException
    {
        public MobileDeviceIOException()
        {
        }

        public MobileDeviceIOException(string message) : base(message)
        {
        }

        public MobileDeviceIOException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected MobileDeviceIOException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
