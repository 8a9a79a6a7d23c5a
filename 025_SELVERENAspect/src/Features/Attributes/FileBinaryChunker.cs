/*
 * Reads a file in order, in chunks the size of the caller's buffer, opening it read-only on the
 * first request and closing it on dispose.
 */
using System.IO;

namespace SELVEREN.Aspect.Features.Attributes {

    public class FileBinaryChunker : IBinaryChunker, System.IDisposable {
        public FileBinaryChunker(string filePath) {
            _filePath = filePath;
        }

        public void Dispose() {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        private readonly string _filePath;

        private FileStream _stream;
        public int FillNextChunk(byte[] buffer) {
            
            if (_stream == null) {
                _stream = new FileStream(_filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
            }

            // Returns the number of bytes copied, which can be less than the buffer length and is
            // 0 once the end of the file is reached.
            return _stream.Read(buffer, 0, buffer.Length);
        }

        protected virtual void Dispose(bool disposing) {
            if (disposing && _stream != null) {
                _stream.Dispose();
                _stream = null;
            }
        }
        
    }
}
