/*
 * Creates a uniquely named temporary file, opens it for reading and writing behind a
 * ServerBinaryWriter, and deletes it on Dispose.
 */
using System;
using System.IO;
namespace ESRI.ArcGIS.Mobile.MobileServices
{
    internal class TemporaryFile : IDisposable
    {
        private FileStream _fileStream;
        private BinaryWriter _binaryWriter;

        public TemporaryFile(CacheVersion cacheVersion)
        {
            // Path.GetTempFileName creates an empty file, so FileMode.Open succeeds.
            this.FileStream = new FileStream(Path.GetTempFileName(), FileMode.Open, FileAccess.ReadWrite);
            this.BinaryWriter = new ServerBinaryWriter(this.FileStream, cacheVersion);
        }

        public FileStream FileStream
        {
            get { return _fileStream; }
            private set { _fileStream = value; }
        }

        public BinaryWriter BinaryWriter
        {
            get { return _binaryWriter; }
            private set { _binaryWriter = value; }
        }

        /// <summary>
        /// Dispose can be called more than once because it returns early after the first call nulls
        /// the stream. The file is deleted in the finally block, even if closing the stream throws.
        /// </summary>
        public void Dispose()
        {
            if (this.FileStream == null)
                return;

            String tempFileName = FileStream.Name;
            try
            {
                this.FileStream.Close();
                this.FileStream = null;
                this.BinaryWriter = null;
            }
            finally
            {
                File.Delete(tempFileName);
            }
        }
    }
}
