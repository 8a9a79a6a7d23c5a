/*
 * Reads a file in caller-sized chunks, opening it lazily on the first FillNextChunk with shared
 * read access and closing it on Dispose.
 */
using System;
using System.IO;

namespace SELVEREN.Aspect.Features.Attributes
{
    public class FileBinaryChunker : IBinaryChunker
    {
        private readonly string _filePath;

        private FileStream _stream;

        public FileBinaryChunker(string filePath)
        {
            _filePath = filePath;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public int FillNextChunk(byte[] buffer)
        {
            if (_stream == null)
            {
                // The stream is kept between calls, so each call continues where the last one
                // stopped.
                _stream = new FileStream(_filePath, FileMode.Open, FileAccess.Read, FileShare.Read);
            }

            // Read may return fewer bytes than the buffer holds; 0 means the end of the file.
            int count = _stream.Read(buffer, 0, buffer.Length);
            return count;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing && _stream != null)
            {
                _stream.Dispose();
                _stream = null;
            }
        }
    }
}
