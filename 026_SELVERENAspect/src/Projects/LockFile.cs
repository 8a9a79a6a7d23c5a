using System;
using System.IO;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Projects {
    /// <summary>
    /// Represents a lock file used to ensure only one applications has access to a file.
    /// </summary>
    public sealed class LockFile {
        private Stream _stream;
        private IFile _fileProvider;

        /// <summary>
        /// The 'open.lock' lock file name.
        /// </summary>
        public const string OPEN = "open.lock";
        /// <summary>
        /// The 'sync.lock' lock file name.
        /// </summary>
        public const string SYNC = "sync.lock";

        private readonly string _path;

        /// <summary>
        /// The lock takes ownership of the open stream; it stays open until Close or Delete so the
        /// lock is held.
        /// </summary>
        internal LockFile(Stream stream, IFile fileProvider, string path) {
            _stream = stream;
            _fileProvider = fileProvider;
            _path = path;
        }

        internal void WriteUser() {
            StreamWriter writer = new StreamWriter(_stream);
            writer.Write(GetCurrentUser());
            writer.Flush();
        }

        /// <summary>
        /// Every handheld writes the same fixed name, so a lock left by this app is always
        /// reclaimed rather than treated as another user's.
        /// </summary>
        private static string GetCurrentUser() {
            return "Aspect Mobile";
        }

        /// <summary>
        /// Gets a lock file for a given path to a file.
        /// </summary>
        /// <param name="path">Path to the lock file.</param>
        /// <param name="fileProvider">Provider used to open the lock file.</param>
        public static LockResult GetLock(string path, IFile fileProvider) {
            LockResult lockResult = new LockResult();

            try {
                // FileShare.Read lets other processes read who holds the lock while blocking them
                // from writing it.
                Stream stream = fileProvider.Open(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read);
                var reader = new StreamReader(stream);
                String user = reader.ReadToEnd();

                if(!String.IsNullOrEmpty(user)) {
                    if(String.Compare(user, GetCurrentUser(), StringComparison.OrdinalIgnoreCase) == 0) {
                        lockResult.MarkReclaimed(user, new LockFile(stream, fileProvider, path));
                    } else {
                        lockResult.MarkAbandoned(user);
                        stream.Dispose();
                    }
                } else {
                    LockFile lockFile = new LockFile(stream, fileProvider, path);
                    lockFile.WriteUser();
                    lockResult.MarkOwned(GetCurrentUser(), lockFile);
                }
            } catch(IOException) {
                try {
                    Stream stream = fileProvider.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);

                    using(StreamReader reader = new StreamReader(stream)) {
                        String user = reader.ReadToEnd();

                        lockResult.MarkFailed(user);
                    }
                } catch(IOException exception) {
                    ErrorLogger.Error(exception.Message, exception);
                    lockResult.MarkFailed(String.Empty);
                } catch(ObjectDisposedException) {
                    lockResult.MarkFailed(String.Empty);
                }
            } catch (ObjectDisposedException disposedException) {
                ErrorLogger.Error(disposedException.Message, disposedException);
                lockResult.MarkFailed(String.Empty);
            }
            return lockResult;
        }

        /// <summary>
        /// Closes the lock file.
        /// </summary>
        public void Close() {
            if(_stream != null) {
                _stream.Dispose();
                _stream = null;
            }
        }

        /// <summary>
        /// Deletes the lock file.
        /// </summary>
        public void Delete() {
            Close();
            if(_fileProvider.Exists(_path)) {
                _fileProvider.Delete(_path);
            }
        }
    }
}
