/*
 * Defines LoggerException and its sealed subtype BadFileTypeException, each of which sets
 * ExceptionName to its own class name in every constructor, so a handler can read the specific
 * kind as a string.
 */
using System;

namespace SELVEREN.Common.Logging
{
    public class LoggerException : Exception
    {
        public LoggerException(string message)
            : base(message)
        {
            ExceptionName = "LoggerException";
        }

        public LoggerException(string message, Exception innerException)
            : base(message, innerException)
        {
            ExceptionName = "LoggerException";
        }

        /// <summary>
        /// The public setter lets any code overwrite the name after construction.
        /// </summary>
        public string ExceptionName { get; set; }
    }

    public sealed class BadFileTypeException : LoggerException
    {
        public BadFileTypeException(string message)
            : base(message)
        {
            ExceptionName = "BadFileTypeException";
        }

        public BadFileTypeException(string message, Exception innerException)
            : base(message, innerException)
        {
            ExceptionName = "BadFileTypeException";
        }
    }
}
