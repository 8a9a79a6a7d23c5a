/*
 * Creates an empty temporary file and opens it for reading and writing, with a ServerBinaryWriter
 * for the given cache version on top; Dispose closes the stream and deletes the file.
 */
using System;
using System.IO;

namespace ESRI.ArcGIS.Mobile.FeatureCaching.Synchronization
{
    /// <summary>
    /// Represents a temporary file, supporting disposal
    /// </summary>
    internal class TemporaryFile : IDisposable
    {
        public TemporaryFile(CacheVersion cacheVersion)
        {
            // Path.GetTempFileName creates the empty file on disk, so FileMode.Open finds it.
            FileStream = new FileStream(Path.GetTempFileName(), FileMode.Open, FileAccess.ReadWrite);
            BinaryWriter = new ServerBinaryWriter(FileStream, cacheVersion);
        }

        public FileStream FileStream { get; private set; }

        public BinaryWriter BinaryWriter { get; private set; }

        #region IDisposable Members

        public void Dispose()
        {
            try
            {
                // A repeated Dispose returns here, because the first call sets FileStream to null.
                if (FileStream == null)
                    return;

                var tmpName = FileStream.Name;

                // The delete runs in a finally block, so the file is removed even if Close throws.
                try
                {
                    //flush and close...
                    FileStream.Close();
                    FileStream = null;
                    BinaryWriter = null;
                }
                finally
                {
                    //delete the tmp file...
                    File.Delete(tmpName); //delete the temporary file
                }
            }
            finally
            {
                GC.SuppressFinalize(this);
            }
        }

        #endregion
    }
}
