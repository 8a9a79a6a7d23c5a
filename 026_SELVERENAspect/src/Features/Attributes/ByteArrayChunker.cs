using System;

namespace SELVEREN.Aspect.Features.Attributes
{
    /// <summary>
    /// Hands out an in-memory byte array in successive chunks. Each call resumes where the last one
    /// stopped.
    /// </summary>
    public class ByteArrayChunker : IBinaryChunker
    {
        private int _currentIndex;

        private byte[] _data;

        public ByteArrayChunker(byte[] data)
        {
            _data = data;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public int FillNextChunk(byte[] buffer)
        {
            // Writers should expect us to throw on null but return 0 bytes if non-null but 0 size.
            if (buffer == null)
            {
                throw new ArgumentNullException("buffer");
            }

            // Stop if we are done writing (or don't exist)
            if (_data == null || _data.Length == 0)
            {
                // A null array, an empty array and a disposed chunker all read as end of data.
                return 0;
            }

            // Figure out how much data is left
            int remaining = _data.Length - _currentIndex;

            // This should never happen since we expect _currentIndex to 
            // equal _data.Length once stream is completed but just in case
            if (remaining == 0)
            {
                return remaining;
            }

            int bufferSize = buffer.Length;

            // The number of bytes to write is the minimum of what is left (_data) 
            // and what the calling controller wants at once (buffer)
            int writeSize = bufferSize <= remaining ? bufferSize : remaining;

            int i = 0;
            for (int x = 0; x < writeSize; x++)
            {
                buffer[i] = _data[_currentIndex];
                i++;
                _currentIndex++;
            }

            return writeSize;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Clearing the array makes later reads return 0 rather than throw.
                _data = null;
            }
        }
    }
}
