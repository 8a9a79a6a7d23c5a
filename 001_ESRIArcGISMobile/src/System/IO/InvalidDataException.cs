/*
 * Exception for invalid data, with constructors for a default message, a custom message, or a
 * message with an inner exception.
 */
using System;

namespace System.IO
{
  [Serializable]
  public sealed class InvalidDataException : System.SystemException
  {
    /// <summary>
    /// With no arguments, the message defaults to "Invalid Data".
    /// </summary>
    public InvalidDataException()
        : base("Invalid Data")
    {
    }

    // Constructs an InvalidDataException with a given message.
    public InvalidDataException(string message)
        : base(message)
    {
    }

    public InvalidDataException(string message,
                                 Exception innerException)
        : base(message, innerException)
    {
    }
  }
}
