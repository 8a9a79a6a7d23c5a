using System;
using System.Runtime.Serialization;
using SELVEREN.MobileBridge.MobileDevice;

namespace SELVEREN.MobileBridge.Rapi
{
    /// <summary>
    /// Raised for failures when invoking through RAPI.
    /// </summary>
    public class RapiInvokeException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RapiInvokeException"/> class.
        /// </summary>
        public RapiInvokeException()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RapiInvokeException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        public RapiInvokeException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RapiInvokeException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="innerException">
        /// The exception that is the cause of the current exception. If the inner parameter is not a null reference,
        /// the current exception is raised in a catch block that handles the inner exception.
        /// </param>
        public RapiInvokeException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RapiInvokeException"/> class.
        /// </summary>
        /// <param name="info">
        /// The <see cref="T:System.Runtime.Serialization.SerializationInfo"/>
        /// that holds the serialized object data about the exception being thrown.
        /// </param>
        /// <param name="context">
        /// The <see cref="T:System.Runtime.Serialization.StreamingContext"/>
        /// that contains contextual information about the source or destination.
        /// </param>
        protected RapiInvokeException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
