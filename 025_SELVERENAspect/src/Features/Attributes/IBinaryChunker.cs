using System;
using SELVEREN.Aspect.DataStorage.SqlCe;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// This interface is used to chunk Binary data for the <see cref="DataStorage.SqlCe.SqlCeBinaryValueChunker"/>.
    /// </summary>
    /// <seealso cref="DataStorage.SqlCe.SqlCeBinaryValueChunker"/>
    public interface IBinaryChunker : IDisposable
    {
        /// <summary>
        /// Chunk the binary data and fill the buffer based
        /// on buffer length.
        /// </summary>
        /// <param name="buffer">empty array that will be filled with binary chunk data.</param>
        /// <returns>number of bytes read in.</returns>
        int FillNextChunk(byte[] buffer);
    }
}
