/*
 * Groups the file, directory and path abstractions into one object so code can take them together.
 * Default builds the FileEx, DirectoryEx and PathEx set on first access and returns that same
 * instance afterwards.
 */
using SELVEREN.Common.Storage;

namespace SELVEREN.Common.Storage
{
    public class FileSystem
    {
        private static FileSystem _default;

        public FileSystem(IFile file, IDirectory directory, IPath path)
        {
            File = file;
            Directory = directory;
            Path = path;
        }

        #region Public Properties

        public static FileSystem Default
        {
            get { return _default ?? (_default = new FileSystem(new FileEx(), new DirectoryEx(), new PathEx())); }
        }

        public IDirectory Directory { get; private set; }

        public IFile File { get; private set; }

        public IPath Path { get; private set; }

        #endregion
    }
}
