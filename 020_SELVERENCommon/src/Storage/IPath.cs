namespace SELVEREN.Common.Storage
{
    /// <summary>
    /// Path operations, for the local disk (<see cref="PathEx"/>) or for a connected device.
    /// </summary>
    public interface IPath
    {
        string Combine(string path1, string path2);
        string GetDirectoryName(string path);
        string GetFileName(string path);
        string GetFileNameWithoutExtension(string path);
        string GetRandomFileName();
        string GetTempPath();
    }
}
