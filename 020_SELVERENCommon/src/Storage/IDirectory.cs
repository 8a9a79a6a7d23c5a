/*
 * Declares the directory operations that code can call without knowing whether the target is the
 * local disk or a connected device, so one caller can be handed either implementation. Method
 * names and overload shapes follow System.IO.Directory. The bool overloads take the recursive
 * choice explicitly, and each timestamp comes as a local and a UTC pair.
 */
using System;

namespace SELVEREN.Common.Storage
{
    /// <summary>
    /// Directory operations, on the local disk (<see cref="DirectoryEx"/>) or on a connected device.
    /// </summary>
    public interface IDirectory
    {
        void CreateDirectory(string path);
        void CreateDirectory(string path, bool recursive);
        void Delete(string path);
        void Delete(string path, bool recursive);
        bool Exists(string path);
        DateTime GetCreationTime(string path);
        DateTime GetCreationTimeUtc(string path);
        string[] GetDirectories(string path);
        string[] GetDirectories(string path, string searchPattern);
        string[] GetFiles(string path);
        /// <summary>
        /// Whether the overloads without a recursive flag return only the top folder's files or
        /// everything below it is left to each implementation.
        /// </summary>
        string[] GetFiles(string path, bool recursive);
        string[] GetFiles(string path, string searchPattern);
        string[] GetFiles(string path, string searchPattern, bool recursive);
        DateTime GetLastAccessTime(string path);
        DateTime GetLastAccessTimeUtc(string path);
        DateTime GetLastWriteTime(string path);
        DateTime GetLastWriteTimeUtc(string path);
        void Move(string source, string destination);
        void SetCreationTime(string path, DateTime creationTime);
        void SetCreationTimeUtc(string path, DateTime creationTimeUtc);
        void SetLastAccessTime(string path, DateTime lastAccessTime);
        void SetLastAccessTimeUtc(string path, DateTime lastAccessTimeUtc);
        void SetLastWriteTime(string path, DateTime lastWriteTime);
        void SetLastWriteTimeUtc(string path, DateTime lastWriteTimeUtc);
    }
}
