/*
 * Exception type for mobile device failures. It has the standard constructor set: empty, message
 * only, message with inner exception, and the protected one used for serialization.
 */
using System;
using System.Runtime.Serialization;

namespace SELVEREN.MobileBridge.MobileDevice
{
    public class MobileDeviceException : Exception
    {
        public MobileDeviceException()
        {
        }

        public MobileDeviceException(string message) : base(message)
        {
        }

        public MobileDeviceException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected MobileDeviceException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
