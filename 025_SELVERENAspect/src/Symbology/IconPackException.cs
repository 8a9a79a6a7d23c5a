/*
 * Exception type with the four standard constructors, the protected one rebuilding an instance
 * from serialized data.
 */
namespace SELVEREN.Aspect.Symbology
{
    using System;
    using System.Runtime.Serialization;

    public class IconPackException : Exception
    {
        #region Constructors and Destructors

        public IconPackException() { }

        public IconPackException(string message)
            : base(message) { }

        public IconPackException(string message, Exception innerException)
            : base(message, innerException) { }

        /// <summary>
        /// Called during deserialization to restore the message and inner exception from the
        /// serialization info.
        /// </summary>
        protected IconPackException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }

        #endregion
    }
}
