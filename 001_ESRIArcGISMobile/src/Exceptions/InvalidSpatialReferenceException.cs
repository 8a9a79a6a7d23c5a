using System;

namespace ESRI.ArcGIS.Mobile.Exceptions
{
    /// <summary>
    /// Marked serializable so the exception can be carried across serialization boundaries like
    /// other exceptions. It is used to signal an invalid coordinate system.
    /// </summary>
    [Serializable]
    public class InvalidSpatialReferenceException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the InvalidSpatialReferenceException class.
        /// </summary>
        public InvalidSpatialReferenceException() : base() { }
        
        /// <summary>
        /// Initializes a new instance of the InvalidSpatialReferenceException class with a specified error message.
        /// </summary>
        /// <param name="message">The message that describes the error. </param>
        public InvalidSpatialReferenceException(string message) : base(message) { }
        
        /// <summary>
        ///  Initializes a new instance of the InvalidSpatialReferenceException class with a specified error message and inner exception.
        /// </summary>
        /// <param name="message">The error message that explains the reason for the exception. </param>
        /// <param name="innerException">The exception that is the cause of the current exception, or a null reference if no inner exception is specified. </param>
        public InvalidSpatialReferenceException(string message, Exception innerException) : base(message, innerException) { }
    }
}
