using System;
using System.Runtime.Serialization;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// A failure of the device helper (JSRapi) or of the communication with the device.
    /// </summary>
    public class JSRapiException : Exception
    {
        public JSRapiException()
        {
        }

        public JSRapiException(string message) : base(message)
        {
        }

        public JSRapiException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected JSRapiException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
