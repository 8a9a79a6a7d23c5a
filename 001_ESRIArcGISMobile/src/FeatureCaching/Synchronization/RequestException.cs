/*
 * Wraps a RequestErrorCode in a serializable exception, so a catch block can branch on ErrorCode
 * instead of parsing the message.
 */
using System;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// A request the server answered with an error code.
    /// </summary>
    [Serializable]
    public class RequestException : Exception
    {
        /// <summary>
        /// With no message given, the name of the error code becomes the exception message.
        /// </summary>
        public RequestException(RequestErrorCode errorCode)
            : base(errorCode.ToString())
        {
            ErrorCode = errorCode;
        }

        public RequestException(string message, RequestErrorCode errorCode)
            : base(message)
        {
            ErrorCode = errorCode;
        }

        public RequestErrorCode ErrorCode { get; private set; }
    }
}
