using System;

namespace ESRI.ArcGIS.Mobile.Exceptions
{
    /// <summary>
    /// Represents an exception during REST request to a secure service.
    /// </summary>
    [Serializable]
    public class TokenCredentialException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TokenCredentialException"/> class.
        /// </summary>
        public TokenCredentialException() : this(string.Empty, 499)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TokenCredentialException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        public TokenCredentialException(string message) : this(message, 499)
        {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="TokenCredentialException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="innerException">The exception that is the cause of the current exception.</param>
        public TokenCredentialException(string message, Exception innerException) : this(message, 499, innerException)
        {
        }
        /// <summary>
        /// Initializes a new instance of the <see cref="TokenCredentialException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="statusCode">The REST response status code.</param>
        public TokenCredentialException(string message, int statusCode) : base(message)
        {
            // The message-only constructors default this to 499.
            StatusCode = statusCode;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="TokenCredentialException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="statusCode">The REST response status code.</param>
        /// <param name="innerException">The exception that is the cause of the current exception.</param>
        public TokenCredentialException(string message, int statusCode, Exception innerException) : base(message, innerException)
        {
            // The status code is kept alongside the inner exception so callers can branch on it
            // without parsing the message.
            StatusCode = statusCode;
        }
        /// <summary>
        /// Gets the REST response status code.
        /// </summary>
        /// <value>The status code.</value>
        public int StatusCode { get; private set; }
    }
}
