using System;

namespace SELVEREN.Aspect.Features.Attributes {

    /// <summary>This class implements a <see cref="IBinaryChunker" /> interface. Its purpose is to provide a fill-in method for remote object organizer.</summary>
    public class ByteArrayChunker : IBinaryChunker, IDisposable {
        /// <summary>The position of the next byte to read</summary>
        private int _currentIndex;

        /// <summary>The internal byte array to chunk</summary>
        private byte[] _data;

        /// <summary>Initializes a new instance of the <see cref="ByteArrayChunker">ByteArrayChunker</see> class.</summary>
        /// <param name="data">Byte[] data to chunk</param>
        public ByteArrayChunker(byte[] data) {
            _data = data;
        }

        #region IBinaryChunker Members
        /// <summary>Fills the next chunk of data.</summary>
        /// <param name="buffer">Buffer containing the data read.</param>
        /// <returns>The number of bytes read.</returns>
        public int FillNextChunk(byte[] buffer) {
            if (buffer == null) {
                throw new ArgumentNullException("buffer");
            }

            // Null or empty data behaves as an exhausted source, so the first call returns 0.
            if (_data == null || _data.Length == 0) {
                return 0;
            }
            
            int length = _data.Length - _currentIndex;
            
            // A return of 0 signals that all data has been handed out.
            if (length == 0) {
                return length;
            }
            int bufferLength = buffer.Length;
            // At most one buffer's worth is copied per call. Example: 10 bytes left and a 4 byte
            // buffer give 4, 4, then 2.
            int serverTempLength = bufferLength <= length ? bufferLength : length;
            int i = 0;

            //I prefer manual copying over Array.Copy() because I dont know what dirty hacks have been done to implement Array.Copy
            for (int j = 0; j < serverTempLength; j++) {
                // Each chunk is written from the start of the buffer, so only the first returned
                // count of bytes is valid.
                buffer[i] = _data[_currentIndex];
                i++;
                _currentIndex++;
            }
            return serverTempLength;
        }

        #endregion
        
        #region IDisposable Members
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                 // Dropping the array makes later FillNextChunk calls return 0.
                 _data = null;
            }
        }
        #endregion
    }

    
}
