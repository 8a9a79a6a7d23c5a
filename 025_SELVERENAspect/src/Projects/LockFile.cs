/*
 * Implements an advisory lock as a small file whose content names the user who holds it. GetLock
 * opens or creates the file and reads it. An empty file is claimed by writing the current user,
 * the current user's own name lets the lock be reclaimed, and any other name marks it abandoned by
 * that user. When the file cannot be opened for writing, it is read with wide sharing so the
 * holder can be reported in a failed result. A returned LockFile keeps its stream open with
 * read-only sharing until Close or Delete.
 */
using System;
using System.IO;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Projects
{
    public sealed class LockFile
    {
        public const string OPEN = "open.lock";
        public const string SYNC = "sync.lock";

        private Stream _stream;
        private IFile _fileProvider;

        private readonly string _path;

        internal LockFile(Stream stream, IFile fileProvider, string path)
        {
            _stream = stream;
            _fileProvider = fileProvider;
            _path = path;
        }

        internal void WriteUser()
        {
            // The writer is flushed but not disposed, because disposing it would close the stream
            // that keeps the lock.
            var writer = new StreamWriter(_stream);
            writer.Write(GetCurrentUser());
            writer.Flush();
        }

        private static string GetCurrentUser()
        {
            var domain = Environment.UserDomainName;
            var user = Environment.UserName;
            // For example, domain DOMAIN and user name USER give DOMAIN\USER; with an empty
            // domain, only USER is written.
            var currentUser = !string.IsNullOrEmpty(domain)
                ? String.Format(@"{0}\{1}", domain, user)
                : user;
            return currentUser;
        }

        public static LockResult GetLock(string path, IFile fileProvider)
        {
            var result = new LockResult();
            try
            {
                //NOTE: .Net has an issue that guarantees no mutual exclusion of CreateFile/OpenFile, see http://support.microsoft.com/kb/316609
                var stream = fileProvider.Open(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read);
                // The reader is not disposed, because that would close the stream kept by a
                // reclaimed or newly owned LockFile.
                var reader = new StreamReader(stream);
                var contents = reader.ReadToEnd();
                if (!string.IsNullOrEmpty(contents))
                {
                    // The whole file content must equal the current user, ignoring case. Any extra
                    // text, such as a trailing newline, counts as a different user.
                    if (string.Compare(contents, GetCurrentUser(), StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        result.MarkReclaimed(contents, new LockFile(stream, fileProvider, path));
                    }
                    else
                    {
                        result.MarkAbandoned(contents);
                        // An abandoned result carries no LockFile, and the file handle is released
                        // here.
                        stream.Dispose();
                    }
                }
                else
                {
                    var lockFile = new LockFile(stream, fileProvider, path);
                    lockFile.WriteUser();
                    result.MarkOwned(GetCurrentUser(), lockFile);
                }
            }
            catch (IOException)
            {
                try
                {
                    //NOTE: same as above
                    var stream = fileProvider.Open(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    using (var reader = new StreamReader(stream))
                    {
                        var contents = reader.ReadToEnd();
                        result.MarkFailed(contents);
                    }
                }
                catch (IOException ex)
                {
                    ErrorLogger.Error(ex.Message, ex);
                    // When the holder cannot be read, the result is Failed with an empty user.
                    result.MarkFailed(String.Empty);
                }
                catch (ObjectDisposedException)
                {
                    result.MarkFailed(String.Empty);
                }
            }
            catch (ObjectDisposedException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                result.MarkFailed(String.Empty);
            }
            return result;
        }

        public void Close()
        {
            if (_stream != null)
            {
                _stream.Dispose();
                _stream = null;
            }
        }

        public void Delete()
        {
            Close();

            if (_fileProvider.Exists(_path))
            {
                _fileProvider.Delete(_path);
            }
        }
    }

    /// <summary>
    /// Holds the outcome of GetLock. Abandoned, Reclaimed or Failed is set for those cases; an
    /// owned lock sets none of the three flags and is known by its non-null LockFile.
    /// </summary>
    public class LockResult
    {
        public bool Abandoned { get; private set; }
        public bool Reclaimed { get; private set; }
        public bool Failed { get; private set; }
        public string User { get; private set; }
        public LockFile LockFile { get; private set; }

        public void MarkAbandoned(string user)
        {
            Abandoned = true;
            User = user;
        }

        public void MarkReclaimed(string user, LockFile lockFile)
        {
            User = user;
            LockFile = lockFile;
            Reclaimed = true;
        }

        public void MarkFailed(string user)
        {
            Failed = true;
            User = user;
        }

        public void MarkOwned(string user, LockFile lockFile)
        {
            LockFile = lockFile;
            User = user;
        }
    }
}
