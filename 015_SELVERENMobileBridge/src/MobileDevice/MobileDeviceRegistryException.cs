/*
 * Keeps only a message and an inner exception, with the four standard exception constructors. It
 * derives straight from Exception, so handlers written for JSRapiException catch
 * MobileDeviceIOException but miss this one.
 */
using System;
using System.Runtime.Serialization;

namespace SELVEREN.MobileBridge.MobileDevice
{
    /// <summary>
    /// A failed operation on the device registry.
    /// </summary>
    public class MobileDeviceRegistryException : Exception
    {
        public MobileDeviceRegistryException()
        {
        }

        public MobileDeviceRegistryException(string message) : base(message)
        {
        }

        public MobileDeviceRegistryException(string message, Exception innerException) : base(message, innerException)
        {
        }

        /// <summary>
        /// Needed to rebuild the exception from serialized data.
        /// </summary>
        protected MobileDeviceRegistryException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
