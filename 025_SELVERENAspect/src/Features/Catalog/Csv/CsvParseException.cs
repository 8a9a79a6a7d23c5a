using System;

namespace SELVEREN.Aspect.Features.Catalog.Csv
{
    /// <summary>
    /// Thrown when there is a problem with parsing a CSV catalog.
    /// </summary>
    [Serializable]
    public class CsvParseException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CsvParseException"/> class.
        /// </summary>
        /// <param name="message">
        /// The message.
        /// </param>
        public CsvParseException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CsvParseException"/> class.
        /// </summary>
        public CsvParseException()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CsvParseException"/> class.
        /// </summary>
        /// <param name="message">
        /// The message.
        /// </param>
        /// <param name="innerException">
        /// The inner exception.
        /// </param>
        public CsvParseException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
