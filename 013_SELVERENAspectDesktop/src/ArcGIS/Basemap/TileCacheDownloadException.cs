using System;
using System.Runtime.Serialization;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Basemap
{
    /// <summary>
    /// Exception thrown when the tile cache scale download fails for some reason.
    /// </summary>
    public class TileCacheDownloadException : Exception
    {
        /// <summary>
        /// Constructs a new instance of the <see cref="TileCacheDownloadException"/> with a specific error message.
        /// </summary>
        /// <param name="message">The message that describes the exception.</param>
        public TileCacheDownloadException(string message) : base(message)
        {
        }

        /// <summary>
        /// Constructs a new instance of the <see cref="TileCacheDownloadException"/> with a specific error 
        /// message and an inner exception that caused it.
        /// </summary>
        /// <param name="message">The message that describes the exception.</param>
        /// <param name="innerException">The inner exception that caused this to throw.</param>
        public TileCacheDownloadException(string message, Exception innerException) : base(message, innerException)
        {
        }

        /// <summary>
        /// Constructs a new instance of the <see cref="TileCacheDownloadException"/> with serialized data.
        /// </summary>
        /// <param name="info">The <see cref="SerializationInfo"/> object that holds the serialized object data.</param>
        /// <param name="context">The <see cref="StreamingContext"/> object that contains the contextual information about the source or desination.</param>
        protected TileCacheDownloadException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
