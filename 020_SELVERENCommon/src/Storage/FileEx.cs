/*
 * Instance wrapper over the static File API behind the IFile interface, with a shared Default
 * instance created on first use. Most members forward straight to File. AppendAllText, Touch and
 * ReadAllText are built on this class's own Open and Create overloads.
 */
using System.IO;
using System.Text;

namespace SELVEREN.Common.Storage
{
    public class FileEx : IFile
    {
        #region Private Members
        /// <summary>
        /// Backing field for Default; it stays null until Default is first read.
        /// </summary>
        private static FileEx _innerFileEx;
        #endregion

        public void AppendAllText(string path, string contents)
        {
            // FileMode.Append creates the file if it is missing and starts writing at its end.
            // Disposing the writer flushes it before the outer stream closes.
            using (var fileStream = Open(path, FileMode.Append))
            {
                using (var writer = new StreamWriter(fileStream))
                {
                    writer.Write(contents);
                }
            }
        }

        public void Copy(string sourceFileName, string destFileName)
        {
            File.Copy(sourceFileName, destFileName);
        }

        public void Copy(string sourceFileName, string destFileName, bool overwrite)
        {
            File.Copy(sourceFileName, destFileName, overwrite);
        }

        public Stream Create(string path)
        {
            return File.Create(path);
        }

        public void Delete(string path)
        {
            File.Delete(path);
        }

        public bool Exists(string path)
        {
            return File.Exists(path);
        }

        public FileAttributes GetAttributes(string path)
        {
            return File.GetAttributes(path);
        }

        public System.DateTime GetCreationTime(string path)
        {
            return File.GetCreationTime(path);
        }

        public System.DateTime GetLastAccessTime(string path)
        {
            return File.GetLastAccessTime(path);
        }

        public System.DateTime GetLastWriteTime(string path)
        {
            return File.GetLastWriteTime(path);
        }

        public void Move(string sourcePath, string destinationPath)
        {
            File.Move(sourcePath, destinationPath);
        }

        public Stream Open(string path, FileMode mode)
        {
            return File.Open(path, mode);
        }

        public Stream Open(string path, FileMode mode, FileAccess access)
        {
            return File.Open(path, mode, access);
        }

        public Stream Open(string path, FileMode mode, FileAccess access, FileShare share)
        {
            return File.Open(path, mode, access, share);
        }

        public void Touch(string path)
        {
            // An existing file is left alone, so its contents and write time are not changed.
            if (Exists(path))
                return;

            // Disposing the stream at once leaves an empty file and releases the handle.
            var stream = Create(path);
            stream.Dispose();
        }

        public string ReadAllText(string path)
        {
            // FileShare.Read lets other readers keep the file open during the read. The
            // StreamReader detects the encoding from a byte order mark and otherwise uses UTF-8.
            using (var fileStream = Open(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                using (var reader = new StreamReader(fileStream))
                {
                    return reader.ReadToEnd();
                }
            }
        }

        public string ReadAllText(string path, Encoding encoding)
        {
            using (var fileStream = Open(path, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                using (var reader = new StreamReader(fileStream, encoding))
                {
                    return reader.ReadToEnd();
                }
            }
        }

        public static FileEx Default
        {
            // FileEx holds no instance state, so any instance created here behaves the same as any
            // other.
            get { return _innerFileEx ?? (_innerFileEx = new FileEx()); }
        }

    }
}
