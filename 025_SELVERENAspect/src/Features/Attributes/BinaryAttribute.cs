using System.IO;

namespace SELVEREN.Aspect.Features.Attributes
{
    public abstract class BinaryAttribute : FeatureAttribute
    {
        /// <summary>
        /// Creates a binary attribute.
        /// </summary>
        /// <param name="name">The column/property to be used for the attribute.</param>
        protected BinaryAttribute(string name) : base(name)
        {
            // Chunk buffers are 10240 bytes; a chunker may fill fewer, and the returned length is
            // what gets written.
            ChunkSize = 10240;
        }

        /// <summary>
        /// Creates a binary attribute.
        /// </summary>
        /// <param name="name">The column/property name to be used for the attribute.</param>
        /// <param name="value">The value for the attribute.</param>
        protected BinaryAttribute(string name, object value) : base(name, value)
        {
            ChunkSize = 10240;
        }

        /// <summary>
        /// The size of the chunks to transfer.
        /// </summary>
        public int ChunkSize { get; protected set; }

        protected override object GetCleanCopy()
        {
            // The snapshot is the current value itself, not a copy.
            return GetValue();
        }

        /// <summary>
        /// Gets a chunker to read from a byte array.
        /// </summary>
        /// <param name="bytes">The bytes to read from.</param>
        /// <returns>An IBinaryChunker that will read the bytes.</returns>
        protected IBinaryChunker GetChunkerForByteArray(byte[] bytes)
        {
            return new ByteArrayChunker(bytes);
        }

        /// <summary>
        /// Gets a byte array from a given IBinaryChunker.
        /// </summary>
        /// <param name="chunker">The chunker to get the bytes from.</param>
        /// <returns>A byte array that represents the bytes contained by the chunker.</returns>
        protected byte[] GetByteArrayFromChunker(IBinaryChunker chunker)
        {
            using(var stream = new MemoryStream())
            {
                var buffer = new byte[ChunkSize];
                var len = chunker.FillNextChunk(buffer);
                // A returned length of zero or less ends the transfer, so a chunker must signal
                // the end that way.
                while(len > 0)
                {
                    stream.Write(buffer, 0, len);
                    len = chunker.FillNextChunk(buffer);
                }
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Sets the value of the attribute from a chunker.
        /// </summary>
        /// <param name="chunker">The chunker to get the value from.</param>
        public abstract void SetValueFromChunker(IBinaryChunker chunker);

        /// <summary>
        /// Gets an IBinaryChunker that can be used to transfer the value of the
        /// attribute.
        /// </summary>
        /// <returns>The chunker to use to transfer the value.</returns>
        public abstract IBinaryChunker GetChunkerForValue();
    }
}
