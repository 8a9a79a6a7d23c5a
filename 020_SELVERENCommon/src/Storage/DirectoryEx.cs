using System;
using System.Collections.Generic;
using System.IO;

namespace SELVEREN.Common.Storage {

    /// <summary>
    /// A static class for performing operations on directories.
    /// </summary>
    public class DirectoryEx : IDirectory {
        private static DirectoryEx _innerDirectoryEx;

        public static DirectoryEx Default {
            get {
                // Lazily creates one shared instance; there is no locking, so two threads on first
                // access may each build one.
                return _innerDirectoryEx ?? (_innerDirectoryEx = new DirectoryEx());
            }
        }

        /// <summary>
        /// Determines whether the given directory path exists.
        /// </summary>
        /// <param name="path">The directory path to determine exists.</param>
        /// <returns>True if the directory exists; otherwise, false.</returns>
        public bool Exists(string path) {
            return Directory.Exists(path);
        }

        /// <summary>
        /// Gets the time the directory at the given path was created.
        /// </summary>
        /// <param name="path">The path to the directory.</param>
        /// <returns>The directories creation time. (UTC)</returns>
        public DateTime GetCreationTimeUtc(string path) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets the time the directory at the given path was created.
        /// </summary>
        /// <param name="path">The path to the directory.</param>
        /// <returns>The directories creation time.</returns>
        public DateTime GetCreationTime(string path) {
            return Directory.GetCreationTime(path);
        }

        /// <summary>
        /// Copies a directory to a new location.
        /// </summary>
        /// <param name="path">The path to the directory.</param>
        /// <param name="destination">The new destination path.</param>
        public void CopyDirectory(string path, string destination) {
            CopyDirectory(path, destination, false);
        }

        /// <summary>
        /// Copies a directory to a new location.
        /// </summary>
        /// <param name="path">The path to the directory.</param>
        /// <param name="destination">The new destination path.</param>
        /// <param name="overwrite">True if existing files should be overwritten.</param>
        public void CopyDirectory(string path, string destination, bool overwrite) {
            // Fails before anything is created at the destination, so a missing source leaves the
            // file system unchanged.
            if (!Exists(path)) {
                throw new FileNotFoundException("The source directory does not exist.");
            }

            if (!Exists(destination)) {
                CreateDirectory(destination);
            }

            // Both lists are taken up front, so folders or files added to the source during the
            // copy are not copied.
            string[] directories = GetDirectories(path, true);
            string[] files = GetFiles(path, true);

            // Directories are created before files so every file's target folder already exists
            // when it is copied.
            foreach (string directory in directories) {
                // Only the leading source path is swapped for the destination; the relative
                // remainder is kept as it is.
                string newPath = Path.Combine(destination, directory.Substring(path.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar));

                if (!Directory.Exists(newPath)) {
                    CreateDirectory(newPath);
                }
            }

            var fileExtension = new FileEx();
            foreach (string file in files) {
                string newPath = Path.Combine(destination, file.Substring(path.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar));
                // Without overwrite, existing target files are skipped rather than raising an
                // error, so a repeated copy only fills in what is missing.
                if (overwrite || !fileExtension.Exists(newPath)) {
                    fileExtension.Copy(file, newPath, overwrite);
                }
            }
        }

        /// <summary>
        /// Creates a directory at a given path.
        /// </summary>
        /// <param name="path">The path at which to create the directory.</param>
        public void CreateDirectory(string path) {
            Directory.CreateDirectory(path);
        }

        /// <summary>
        /// Creates a new directory at a given path, optionally creating any nonexistent
        /// paths within it.
        /// </summary>
        /// <param name="path">The path to create the directory at.</param>
        /// <param name="recursive">True if nonexistent directories within the path should
        /// be created.</param>
        public void CreateDirectory(string path, bool recursive) {
            if (recursive) {
                CreateDirectoryRecursive(path);
            } else {
                CreateDirectory(path);
            }
        }

        /// <summary>
        /// Walks up from the deepest path to the first existing ancestor, then creates the missing
        /// levels top-down; for "\a\b\c" with only "\a" present it creates "\a\b" then "\a\b\c".
        /// </summary>
        private static void CreateDirectoryRecursive(string path) {
            var nonExistentPaths = new List<string>();
            string currentPath = path;

            // Keep track of each non existent path.
            while (!String.IsNullOrEmpty(currentPath) && !Directory.Exists(currentPath)) {
                // Inserting at the front keeps the list ordered parent-first for the creation
                // loop.
                nonExistentPaths.Insert(0, currentPath);
                // GetDirectoryName returns null or empty at the root, which ends the loop.
                currentPath = Path.GetDirectoryName(currentPath);
            }

            // Create each directory.
            foreach (string newPath in nonExistentPaths) {
                Directory.CreateDirectory(newPath);
            }
        }

        /// <summary>
        /// Gets directories within a given path.
        /// </summary>
        /// <param name="path">The path to search within.</param>
        /// <param name="searchPattern">The search pattern to use. (ex "*.*")</param>
        /// <returns>A string array filled with strings referring to 
        /// each subdirectory within the directory.</returns>
        public string[] GetDirectories(string path, string searchPattern) {
            return Directory.GetDirectories(path, searchPattern);
        }

        /// <summary>
        /// Gets directories within a given path.
        /// </summary>
        /// <param name="path">The path to search within.</param>
        /// <param name="searchPattern">The search pattern to use. (ex "*.*")</param>
        /// <param name="recursive">True if all subdirectories should be explored.</param>
        /// <returns>A string array filled with strings referring to 
        /// each subdirectory within the directory.</returns>
        public string[] GetDirectories(string path, string searchPattern, bool recursive) {
            if (!recursive) {
                return Directory.GetDirectories(path, searchPattern);
            }

            return RecurseDirectories(path, searchPattern).ToArray();
        }

        /// <summary>
        /// Depth-first: each directory is followed right away by all of its descendants.
        /// </summary>
        private List<string> RecurseDirectories(string path, string searchPattern) {
            var directories = new List<string>();
            var matches = new HashSet<string>(GetDirectories(path, searchPattern));
            foreach (string dir in GetDirectories(path)) {
                if (matches.Contains(dir)) {
                    directories.Add(dir);
                }
                directories.AddRange(RecurseDirectories(dir, searchPattern));
            }
            return directories;
        }

        /// <summary>
        /// Gets directories within a given path.
        /// </summary>
        /// <param name="path">The path to search within.</param>
        /// <param name="recursive">True if all subdirectories should be explored.</param>
        /// <returns>A string array filled with strings referring to 
        /// each subdirectory within the directory.</returns>
        public string[] GetDirectories(string path, bool recursive) {
            return GetDirectories(path, "*", recursive);
        }

        /// <summary>
        /// Gets all files within a directory that match the given parameters.
        /// </summary>
        /// <param name="path">The path to search.</param>
        /// <param name="searchPattern">The search pattern to use. (ex "*.*")</param>
        /// <returns>A string array of all files within the directory.</returns>
        public string[] GetFiles(string path, string searchPattern) {
            return Directory.GetFiles(path, searchPattern);
        }

        /// <summary>
        /// Gets all files within a directory that match the given parameters.
        /// </summary>
        /// <param name="path">The path to search.</param>
        /// <param name="searchPattern">The search pattern to use. (ex "*.*")</param>
        /// <param name="recursive">True if subdirectories should be included.</param>
        /// <returns>A string array of all files within the directory.</returns>
        public string[] GetFiles(string path, string searchPattern, bool recursive) {
            if (!recursive) {
                return GetFiles(path, searchPattern);
            }

            return GetFilesRecursive(path, searchPattern);
        }

        /// <summary>
        /// Gets all files within a directory.
        /// </summary>
        /// <param name="path">The path to get files from.</param>
        /// <returns>A string array of files within the directory.</returns>
        public string[] GetFiles(string path) {
            return Directory.GetFiles(path);
        }

        /// <summary>
        /// Gets all files within a directory.
        /// </summary>
        /// <param name="path">The path to get files from.</param>
        /// <param name="recursive">True if subdirectories should be included.</param>
        /// <returns>A string array of files within the directory.</returns>
        public string[] GetFiles(string path, bool recursive) {
            return GetFiles(path, "*", recursive);
        }

        /// <summary>
        /// Gets files of the current folder first, then walks every subfolder; only the file search
        /// uses the pattern, never the folder walk.
        /// </summary>
        private string[] GetFilesRecursive(string path, string searchPattern) {
            var files = new List<string>(GetFiles(path, searchPattern));
            foreach (string dir in GetDirectories(path)) {
                files.AddRange(GetFilesRecursive(dir, searchPattern));
            }
            return files.ToArray();
        }

        /// <summary>
        /// Gets the last time the directory at the given path was accessed.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <returns>The directories last access time.</returns>
        public DateTime GetLastAccessTime(string path) {
            return Directory.GetLastAccessTime(path);
        }

        /// <summary>
        /// Gets the last time the directory at the given path was accessed.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <returns>The directories last access time. (UTC)</returns>
        public DateTime GetLastAccessTimeUtc(string path) {
            return Directory.GetLastAccessTime(path).ToUniversalTime();
        }

        /// <summary>
        /// Gets the last time the directory at the given path was wrote to.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <returns>The directories last write time.</returns>
        public DateTime GetLastWriteTime(string path) {
            return Directory.GetLastWriteTime(path);
        }

        /// <summary>
        /// Gets the last time the directory at the given path was wrote to.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <returns>The directories last write time. (UTC)</returns>
        public DateTime GetLastWriteTimeUtc(string path) {
            return Directory.GetLastWriteTime(path).ToUniversalTime();
        }

        /// <summary>
        /// Moves a directory from one location to another.
        /// </summary>
        /// <param name="source">The source path.</param>
        /// <param name="destination">The new destination path.</param>
        public void Move(string source, string destination) {
            Directory.Move(source, destination);
        }

        /// <summary>
        /// Sets the time the directory at the given path was created.
        /// </summary>
        /// <param name="path">The path to the directory.</param>
        /// <param name="creationTimeUtc">The new creation time. (UTC)</param>
        public void SetCreationTimeUtc(string path, DateTime creationTimeUtc) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sets the time the directory at the given path was created.
        /// </summary>
        /// <param name="path">The path to the directory.</param>
        /// <param name="creationTime">The new creation time.</param>
        public void SetCreationTime(string path, DateTime creationTime) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sets the last time the directory at the given path was accessed.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <param name="lastAccessTime">The directories new last access time.</param>
        public void SetLastAccessTime(string path, DateTime lastAccessTime) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sets the last time the directory at the given path was accessed.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <param name="lastAccessTimeUtc">The directories new last access time. (UTC)</param>
        public void SetLastAccessTimeUtc(string path, DateTime lastAccessTimeUtc) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sets the last time the directory at the given path was written to.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <param name="lastWriteTime">The directories new last write time.</param>
        public void SetLastWriteTime(string path, DateTime lastWriteTime) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sets the last time the directory at the given path was written to.
        /// </summary>
        /// <param name="path">The given path.</param>
        /// <param name="lastWriteTimeUtc">The directories new last write time. (UTC)</param>
        public void SetLastWriteTimeUtc(string path, DateTime lastWriteTimeUtc) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Gets the directories within a directory at the given path.
        /// </summary>
        /// <param name="path">The directory path.</param>
        /// <returns>An array of directories.</returns>
        public string[] GetDirectories(string path) {
            return Directory.GetDirectories(path);
        }

        /// <summary>
        /// Deletes the specified directory from the file system.
        /// </summary>
        /// <param name="path">The path to the directory to delete.</param>
        public void Delete(string path) {
            Directory.Delete(path);
        }

        /// <summary>
        /// Deletes a directory from the file system.
        /// </summary>
        /// <param name="path">The path to the directory to delete.</param>
        /// <param name="recursive">True to also delete contained files and subdirectories</param>
        public void Delete(string path, bool recursive) {
            Directory.Delete(path, recursive);
        }
    }
}
