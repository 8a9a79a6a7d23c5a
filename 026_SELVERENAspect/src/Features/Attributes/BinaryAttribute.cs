using System.IO;

using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Base-type for binary part attributes.
    /// </summary>
    public abstract class BinaryAttribute : FeatureAttribute
    {

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        protected BinaryAttribute(string name)
            : base(name)
        {
            // Set after the base constructor has run, so any SetValue run from the base
            // constructor still sees a ChunkSize of 0.
            ChunkSize = 5120;
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="name">The name of the attribute.</param>
        /// <param name="value">The value of the attribute.</param>
        protected BinaryAttribute(string name, object value)
            : base(name, value)
        {
            ChunkSize = 5120;
        }

        /// <summary>
        /// Gets the chunk size in bytes to use when getting and setting data.
        /// </summary>
        public int ChunkSize { get; protected set; }

        /// <summary>
        /// Returns the value.
        /// </summary>
        protected override object GetCleanCopy()
        {
            // Unlike a DeepClone, this returns the live value, so IsDirty depends on GetValue
            // giving a new or unchanged object.
            return GetValue();
        }


        /// <summary>
        /// Sets the value from the chunker.
        /// </summary>
        /// <param name="chunker">The chunker from which to get the data.</param>
        public abstract void SetValueFromChunker(IBinaryChunker chunker);

        #region Chunking

        /// <summary>
        /// Gets a binary chunker for the value of this attribute.
        /// </summary>
        public abstract IBinaryChunker GetChunkerForValue();

        /// <summary>
        /// Gets a binary chunker for a byte array.
        /// </summary>
        /// <param name="bytes">The byte array from which to get the chunker.</param>
        protected IBinaryChunker GetChunkerForByteArray(byte[] bytes)
        {
            return new ByteArrayChunker(bytes);
        }

        /// <summary>
        /// Gets a byte array from a chunker.
        /// </summary>
        /// <param name="chunker">The chunker from which to get the data.</param>
        /// <returns>The data of the chunker encapsulated in a byte array.</returns>
        protected byte[] GetByteArrayFromChunker(IBinaryChunker chunker)
        {
            using (var stream = new MemoryStream())
            {
                // One buffer is reused for every chunk; only the first chunkSize bytes written on
                // each pass are valid.
                var chunk = new byte[ChunkSize];
                var chunkSize = chunker.FillNextChunk(chunk);
                // A count of 0 or less ends the read, so a chunker must return 0 when it has no
                // more data.
                while (chunkSize > 0)
                {
                    stream.Write(chunk, 0, chunkSize);
                    chunkSize = chunker.FillNextChunk(chunk); // try to get more data
                }

                // ToArray copies only the bytes written, e.g. chunks of 5120 and 880 give a
                // 6000-byte array.
                return stream.ToArray();
            }
        }

        #endregion Chunking
    }
}
