/*
 * Declares the file operations a caller needs, so the same code can read, write, copy or move
 * files on the local disk or on a connected device. Create and Open return a Stream rather than a
 * FileStream, so an implementation can hand back any stream type.
 */
using System;
using System.IO;
using System.Text;

namespace SELVEREN.Common.Storage
{
    /// <summary>
    /// File operations, on the local disk (<see cref="FileEx"/>) or on a connected device.
    /// </summary>
    public interface IFile
    {
        void AppendAllText(string path, string contents);
        void Copy(string sourceFileName, string destFileName);
        void Copy(string sourceFileName, string destFileName, bool overwrite);
        Stream Create(string path);
        void Delete(string path);
        bool Exists(string path);
        FileAttributes GetAttributes(string path);
        DateTime GetCreationTime(string path);
        DateTime GetLastAccessTime(string path);
        DateTime GetLastWriteTime(string path);
        void Move(string sourcePath, string destinationPath);
        Stream Open(string path, FileMode mode);
        Stream Open(string path, FileMode mode, FileAccess access);
        Stream Open(string path, FileMode mode, FileAccess access, FileShare share);
        string ReadAllText(string path);
        string ReadAllText(string path, Encoding encoding);
        void Touch(string path);
    }
}
