/*
 * Exception for a failed address lookup, with the usual set of constructors, including the one
 * used for serialization.
 */
using System;
using System.Runtime.Serialization;

namespace SELVEREN.Aspect.Location
{
    public class FindAddressException : Exception
    {
        public FindAddressException()
        {
        }

        public FindAddressException(string message)
            : base(message)
        {
        }

        public FindAddressException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// Used when the exception is deserialized; it restores the base Exception fields from
        /// info.
        /// </summary>
        protected FindAddressException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
