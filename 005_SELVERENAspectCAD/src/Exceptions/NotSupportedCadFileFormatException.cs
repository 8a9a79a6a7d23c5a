/*
 * Exception for a drawing that fails the format check; CadImport throws it when DwgProcessor
 * reports the opened file as invalid.
 */
using System;

namespace SELVEREN.Aspect.CAD.Exceptions
{
    public class NotSupportedCadFileFormatException : Exception
    {
        public NotSupportedCadFileFormatException(string message)
            : base(message)
        {
        }

        public NotSupportedCadFileFormatException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
