/*
 * Exception for a CAD entity type that cannot be imported; the two-string constructor stores the
 * offending type in UnSupportedType, which the other constructors leave null.
 */
using System;

namespace SELVEREN.Aspect.CAD.Exceptions
{
    public class NotSupportedCadEntityTypeException : Exception
    {
        public string UnSupportedType { get; set; }

        public NotSupportedCadEntityTypeException()
        {
        }

        public NotSupportedCadEntityTypeException(string message, string unSupportedType) : base (message)
        {
            this.UnSupportedType = unSupportedType;
        }

        public NotSupportedCadEntityTypeException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
