/*
 * Defines an exception type that adds no members of its own; its four constructors hand the
 * message, inner exception or serialization data straight to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace SELVEREN.MobileBridge
{
    /// <summary>
    /// Excepption to indicate something the <see cref="JSDeviceApp"/> knows about is missing.
    /// </summary>
    public class MissingPrerequisiteException : Exception
    {
        public MissingPrerequisiteException()
        { }
        public MissingPrerequisiteException(string message)
            : base(message)
        { }
        public MissingPrerequisiteException(string message, Exception innerException)
            : base(message, innerException)
        { }
        /// <summary>
        /// Used when an instance is deserialized; the base constructor restores the stored message
        /// and inner exception.
        /// </summary>
        protected MissingPrerequisiteException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        { }
    }
}
