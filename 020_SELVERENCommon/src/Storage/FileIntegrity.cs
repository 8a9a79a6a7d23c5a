using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;

namespace SELVEREN.Common.Storage
{
    /// <summary>
    /// Provides utility class for file/directory integrity
    /// </summary>
    public class FileIntegrity
    {
        /// <summary>
        /// Read size, in bytes, for hashing directory contents; it only affects memory use and
        /// number of reads, not the hash.
        /// </summary>
        private const int BUFFER_LENGTH = 2000;
        private readonly IDirectory _directory;
        private readonly IFile _file;
        /// <summary>
        /// The salt bytes go in after all file contents, so a directory hash never equals a plain
        /// SHA1 of the same bytes.
        /// </summary>
        private static readonly byte[] _salt = { 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09, 0x0A };

        public FileIntegrity(IFile file, IDirectory directory)
        {
            if(file == null)
            {
                throw new ArgumentNullException("file");
            }
            if(directory == null)
            {
                throw new ArgumentNullException("directory");
            }
            _file = file;
            _directory = directory;
        }

        /// <summary>
        /// Returns the hash of the files in the directory, optionally traversing sub-directories 
        /// </summary>
        /// <param name="directoryName">Fully qualified path to the directory</param>
        /// <param name="recursive">If true, traverse sub-directories</param>
        /// <returns>Byte array of hash for directory</returns>
        /// <exception cref="ArgumentNullException">if file name is null</exception>
        /// <exception cref="ArgumentException">if file name is empty</exception>
        /// <exception cref="ArgumentException">if the directory doesn't exist</exception>
        public byte[] GetDirectoryHash(string directoryName, bool recursive)
        {
            if(string.IsNullOrEmpty(directoryName))
            {
                // An empty name also throws ArgumentNullException, not the ArgumentException the
                // documentation lists.
                throw new ArgumentNullException("directoryName");
            }
            if(!_directory.Exists(directoryName))
            {
                throw new ArgumentException("The file doesn't exist.", "directoryName");
            }

            var allFiles = new List<string>();
            if(recursive)
            {
                GetAllFiles(directoryName, allFiles);
            }
            else
            {
                var files = _directory.GetFiles(directoryName);
                allFiles.AddRange(files.ToList());
            }

            if(allFiles.Count == 0)
            {
                // An empty directory gives null, not a hash, so callers must check for null.
                return null;
            }

            // Sorting ignores case, so the hash does not depend on the order the files were listed
            // in. Only contents are hashed, not names, so moving bytes between files can give the
            // same hash.
            allFiles.Sort((a, b) => string.Compare(a, b, true));
            return GetHashOfFiles(allFiles);
        }

        /// <summary>
        /// Gets the SHA1 hash of the specified file.
        /// </summary>
        /// <param name="fileName">Name of the file.</param>
        /// <returns>
        /// Byte array of the file
        /// </returns>
        /// <exception cref="ArgumentNullException">if file name is null</exception>
        /// <exception cref="ArgumentException">if file name is empty</exception>
        /// <exception cref="ArgumentException">if the file doesn't exist</exception>
        public byte[] GetFileHash(string fileName)
        {
            if(string.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException("fileName");
            }
            if(!_file.Exists(fileName))
            {
                throw new ArgumentException("The file doesn't exist.", "fileName");
            }

            using(var stream = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                var cryptoProvider = new SHA1CryptoServiceProvider();
                return cryptoProvider.ComputeHash(stream);
            }
        }

        /// <summary>
        /// Gets the hash of the given files.
        /// </summary>
        /// <param name="files">The files to hash.</param>
        /// <returns>The hash of the files.</returns>
        private static byte[] GetHashOfFiles(IEnumerable<string> files)
        {
            var cryptoProvider = new SHA1CryptoServiceProvider();
            cryptoProvider.Initialize();

            var buffer = new byte[BUFFER_LENGTH];

            foreach(var file in files)
            {
                using(var stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    int read;
                    while((read = stream.Read(buffer, 0, BUFFER_LENGTH)) > 0)
                    {
                        cryptoProvider.TransformBlock(buffer, 0, read, buffer, 0);
                    }
                }
            }

            // TransformFinalBlock has to run before Hash can be read; here it also appends the
            // salt.
            cryptoProvider.TransformFinalBlock(_salt, 0, _salt.Length);
            return cryptoProvider.Hash;
        }

        private void GetAllFiles(string directoryName, List<string> allFiles)
        {
            var files = _directory.GetFiles(directoryName);
            allFiles.AddRange(files);

            var directories = _directory.GetDirectories(directoryName);
            foreach(var directory in directories)
            {
                // Depth-first recursion; a very deep tree uses one stack frame per level.
                GetAllFiles(directory, allFiles);
            }
        }
    }
}
