/*
 * Implements IPath by passing each call straight to System.IO.Path, for code that works on the
 * local disk.
 */
using System.IO;

namespace SELVEREN.Common.Storage
{
    /// <summary>
    /// Path operations on the local disk.
    /// </summary>
    public class PathEx : IPath
    {
        /// <summary>
        /// Created on the first read of Default and reused afterwards; PathEx holds no state, so
        /// two instances made by racing threads would behave alike.
        /// </summary>
        private static PathEx _innerPathEx;

        public static PathEx Default
        {
            get { return _innerPathEx ?? (_innerPathEx = new PathEx()); }
        }

        public string Combine(string path1, string path2)
        {
            return Path.Combine(path1, path2);
        }

        public string GetDirectoryName(string path)
        {
            return Path.GetDirectoryName(path);
        }

        public string GetFileName(string path)
        {
            return Path.GetFileName(path);
        }

        public string GetFileNameWithoutExtension(string path)
        {
            return Path.GetFileNameWithoutExtension(path);
        }

        public string GetRandomFileName()
        {
            return Path.GetRandomFileName();
        }

        public string GetTempPath()
        {
            return Path.GetTempPath();
        }
    }
}
