using System.IO;

namespace SELVEREN.MobileBridge.Types
{
    /// <summary>
    /// Class that represents a DataFile.
    /// </summary>
    public class DataFileInfo
    {
        public DataFileInfo(string path)
        {
            FullPath = path;
        }

        /// <summary>
        /// The full path including file name and extension.
        /// </summary>
        public string FullPath { get; set; }

        /// <summary>
        /// The name of the file without extension.
        /// </summary>
        public string Name
        {
            get
            {
                // A null or empty path gives an empty name instead of an exception from Path.
                if (!string.IsNullOrEmpty(FullPath))
                {
                    return Path.GetFileNameWithoutExtension(FullPath);
                }
                return string.Empty;
            }
        }
        /// <summary>
        /// The directory path to the location of the file.
        /// </summary>
        public string Directory
        {
            get
            { 
                if (!string.IsNullOrEmpty(FullPath))
                {
                    return Path.GetDirectoryName(FullPath);
                }
                return string.Empty;
            }
        }

        /// <summary>
        /// Check if the file exists using the specified <see cref="FullPath"/>.
        /// </summary>
        public bool Exists
        {
            get
            {
                // A null or empty path is reported as not existing without touching the disk.
                return !string.IsNullOrEmpty(FullPath) && File.Exists(FullPath); ;
            }
        }
    }
}
