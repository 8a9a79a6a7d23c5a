using System;
using System.Collections.Generic;
using System.Linq;

namespace SELVEREN.Aspect
{
    using System.Globalization;
    using System.IO;

    using SELVEREN.Aspect.Features.Catalog;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Storage;

    /// <summary>
    /// The synchable item locator service.
    /// </summary>
    /// <typeparam name="T">
    /// </typeparam>
    public class SynchableItemLocatorService<T>
        where T : SynchableItemInfo
    {
        /// <summary>
        /// Gets the item directories.
        /// </summary>
        /// <param name="allItemsDirectory">All items directory.</param>
        /// <returns>The get item directories.</returns>
        public List<string> GetItemDirectories(string allItemsDirectory, IDirectory directoryProvider)
        {
            var directories = new List<string>();

            // If our projects directory doesn't exist then return an empty list.
            if (!directoryProvider.Exists(allItemsDirectory))
            {
                return directories;
            }

            string[] dirs = directoryProvider.GetDirectories(allItemsDirectory);
            
            foreach (string dir in dirs)
            {
                // Path.GetFileName returns the last path segment, which for a folder path is the
                // folder name itself.
                string directory = Path.GetFileName(dir);
                // Skips paths whose last segment is empty, such as ones ending in a separator.
                if (string.IsNullOrEmpty(directory))
                {
                    continue;
                }

                var id = new Guid();
                try
                {
                    // Only names that parse as a Guid are accepted; a FormatException simply means
                    // the folder is not an item folder. An empty array from GetDirectories gives
                    // an empty list.
                    id = new Guid(directory);
                    directories.Add(dir);
                }
                catch (FormatException)
                {
                    continue;
                }
            }

            return directories;
        }

        /// <summary>
        /// The get item file paths.
        /// </summary>
        /// <param name="itemsDirectory">The projects directory.</param>
        /// <param name="directoryProvider">The directory storage mechanism.</param>
        /// <returns>The get item file paths.</returns>
        public string[] GetItemFilePaths(string itemsDirectory, IDirectory directoryProvider)
        {
            // The search pattern depends on T, so for types other than ProjectInfo or CatalogInfo
            // this throws NotSupportedException.
            return directoryProvider.Exists(itemsDirectory) ? directoryProvider.GetFiles(itemsDirectory, "*." + GetItemFileExtension()) : new string[0];
        }

        /// <summary>
        /// Gets the item id from item directory name.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <returns>
        /// The get item id from item directory name
        /// </returns>
        /// <exception cref="ArgumentException"></exception>
        public Guid GetItemIdFromItemDirectoryName(string itemDirectory)
        {
            string itemDirectoryName = Path.GetFileName(itemDirectory);

            if (string.IsNullOrEmpty(itemDirectoryName))
            {
                throw new ArgumentException("The specified directory is not a valid project directory");
            }

            try
            {
                var id = new Guid(itemDirectoryName);
                return id;
            }
            catch (Exception)
            {
                throw new ArgumentException("The specifid directory is not a valid project directory");
            }
        }

        /// <summary>
        /// Gets the item info path.
        /// </summary>
        /// <param name="itemsDirectory">The projects directory.</param>
        /// <param name="itemInfo">The project info.</param>
        /// <returns>
        /// The get item info path
        /// </returns>
        public string GetItemInfoPath(string itemsDirectory, T itemInfo)
        {
            string itemDirectory = GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            // The path is built as itemsDirectory\{Id}\{Name}.{ItemInfo extension} and is not
            // checked for existence.
            return GetItemInfoPath(itemDirectory, itemInfo.Name);
        }

        /// <summary>
        /// Gets the item info name.
        /// </summary>
        /// <param name="itemDirectory">The project directory.</param>
        /// <param name="itemName">The project name.</param>
        /// <returns>
        /// The get item info name
        /// </returns>
        public string GetItemInfoPath(string itemDirectory, string itemName)
        {
            return Path.Combine(itemDirectory, string.Format("{0}.{1}", itemName, FileExtensions.ItemInfo));
        }

        /// <summary>
        /// Gets the item info path found in the item directory.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <param name="directoryProvider">The directory storage mechanism.</param>
        /// <returns>
        /// The get item info path
        /// </returns>
        public string GetItemInfoPath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            string[] infoPaths = directoryProvider.GetFiles(itemDirectory, string.Format(CultureInfo.InvariantCulture, "*.{0}", FileExtensions.ItemInfo));

            // If more than one file matches, only the first in GetFiles order is returned; when
            // there is none, the result is empty.
            return infoPaths.Length > 0 ? infoPaths[0] : string.Empty;
        }

        /// <summary>
        /// Gets the item name from its item file name.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <returns>The get item name from its item file name.</returns>
        public string GetItemNameFromItemFileName(string itemDirectory, IDirectory directoryProvider)
        {
            // When the directory or file is missing, this gives an empty path, so the name
            // returned is empty too.
            string itemFilePath = GetItemPath(itemDirectory, directoryProvider);
            return Path.GetFileNameWithoutExtension(itemFilePath);
        }

        /// <summary>
        /// The get item path.
        /// </summary>
        /// <param name="itemDirectory">The project directory.</param>
        /// <param name="directoryProvider">The directory storage mechanism.</param>
        /// <returns>
        /// The get project path
        /// </returns>
        public string GetItemPath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            string[] itemPaths = directoryProvider.GetFiles(itemDirectory, string.Format(CultureInfo.InvariantCulture, "*.{0}", GetItemFileExtension()));

            return itemPaths.Length > 0 ? itemPaths[0] : string.Empty;
        }

        /// <summary>
        /// The get project path.
        /// </summary>
        /// <param name="itemsDirectory">The projects directory.</param>
        /// <param name="itemInfo">The project info.</param>
        /// <returns>The get project path.</returns>
        public string GetItemPath(string itemsDirectory, T itemInfo)
        {
            string itemDirectory = this.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            return GetItemPath(itemDirectory, itemInfo.Name);
        }

        /// <summary>
        /// Gets the item path.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <param name="itemName">The item name.</param>
        /// <returns>
        /// The get item path
        /// </returns>
        public string GetItemPath(string itemDirectory, string itemName)
        {
            // For example, a ProjectInfo named "Site" in folder D gives D\Site.{Project
            // extension}.
            return Path.Combine(itemDirectory, string.Format("{0}.{1}", itemName, GetItemFileExtension()));
        }

        /// <summary>
        /// Gets the item sync file path.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <returns>
        /// The get item sync file path
        /// </returns>
        public string GetItemSyncFilePath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            // Unlike its sibling lookups, this pattern is formatted with the current culture; it
            // returns only the first match, or empty.
            string[] syncPaths = directoryProvider.GetFiles(itemDirectory, string.Format("*.{0}", FileExtensions.Synching));

            return syncPaths.Length > 0 ? syncPaths[0] : string.Empty;
        }

        /// <summary>
        /// Gets the item version info.
        /// </summary>
        /// <param name="itemDirectory">The project directory.</param>
        /// <param name="itemName">The project name.</param>
        /// <returns>
        /// The get item version info
        /// </returns>
        public string GetItemVersionInfoPath(string itemDirectory, string itemName)
        {
            return Path.Combine(itemDirectory, string.Format("{0}.{1}", itemName, FileExtensions.ProjectVersionInfo));
        }

        /// <summary>
        /// The get version info path.
        /// </summary>
        /// <param name="itemDirectory">The project directory.</param>
        /// <param name="directoryProvider">The directory storage mechanism.</param>
        /// <returns>The get version info path.</returns>
        public string GetItemVersionInfoPath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            string[] versionPaths = directoryProvider.GetFiles(itemDirectory, string.Format(CultureInfo.InvariantCulture, "*.{0}", FileExtensions.ProjectVersionInfo));

            return versionPaths.Length > 0 ? versionPaths[0] : string.Empty;
        }

        /// <summary>
        /// Gets the item version info path.
        /// </summary>
        /// <param name="itemsDirectory">The items directory.</param>
        /// <param name="itemInfo">The item info.</param>
        /// <returns>
        /// The get item version info path
        /// </returns>
        public string GetItemVersionInfoPath(string itemsDirectory, T itemInfo)
        {
            string itemDirectory = this.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            return GetItemVersionInfoPath(itemDirectory, itemInfo.Name);
        }

        /// <summary>
        /// The get open lock path.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <returns>The get open lock path.</returns>
        public string GetOpenLockPath(string itemDirectory)
        {
            // Lock file names are fixed and do not depend on the item name.
            return Path.Combine(itemDirectory, "open.lock");
        }

        /// <summary>
        /// Gets the item sync lock path.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <returns>
        /// The get item sync lock path
        /// </returns>
        public string GetSyncLockPath(string itemDirectory)
        {
            return Path.Combine(itemDirectory, "sync.lock");
        }

        /// <summary>
        /// Gets the item backup path.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <param name="itemName">The item name.</param>
        /// <returns>
        /// The get item backup path
        /// </returns>
        public string GetItemBackupPath(string itemDirectory, string itemName)
        {
            return Path.Combine(itemDirectory, string.Format(CultureInfo.InvariantCulture, "{0}.{1}", itemName, FileExtensions.Backup));
        }

        /// <summary>
        /// The get backup files.
        /// </summary>
        /// <param name="itemDirectory">The item directory.</param>
        /// <param name="directoryProvider">The directory storage mechanism.</param>
        /// <returns>The get backup files.</returns>
        public string GetItemBackupPath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            string[] backupPaths = directoryProvider.GetFiles(itemDirectory, string.Format(CultureInfo.InvariantCulture, "*.{0}", FileExtensions.Backup));
            return backupPaths.Length > 0 ? backupPaths[0] : string.Empty;
        }

        /// <summary>
        /// Gets the item directory path.
        /// </summary>
        /// <param name="itemsDirectory">The items directory.</param>
        /// <param name="itemId">The item id.</param>
        /// <returns>
        /// The get item directory path
        /// </returns>
        public string GetItemDirectoryPath(string itemsDirectory, Guid itemId)
        {
            // The folder name is the Guid in its default form, which GetItemDirectories and
            // GetItemIdFromItemDirectoryName parse back.
            return Path.Combine(itemsDirectory, itemId.ToString());
        }

        /// <summary>
        /// The item directory exists.
        /// </summary>
        /// <param name="itemsDirectory">The items directory.</param>
        /// <param name="itemId">The item id.</param>
        /// <param name="directoryProvider">The directory storage mechanism.</param>
        /// <returns>The project directory exists.</returns>
        public bool ItemDirectoryExists(string itemsDirectory, Guid itemId, IDirectory directoryProvider)
        {
            string itemDirectory = this.GetItemDirectoryPath(itemsDirectory, itemId);
            return directoryProvider.Exists(itemDirectory);
        }

        /// <summary>
        /// The get item file extension.
        /// </summary>
        /// <returns>
        /// The get item file extension
        /// </returns>
        /// <exception cref="NotSupportedException"></exception>
        private static string GetItemFileExtension()
        {
            // The extension is chosen by the exact type, so types derived from ProjectInfo or
            // CatalogInfo are not matched and throw.
            var sourceType = typeof(T);

            if (sourceType == typeof(ProjectInfo))
            {
                return FileExtensions.Project;
            }

            if (sourceType == typeof(CatalogInfo))
            {
                return FileExtensions.Catalog;
            }

            throw new NotSupportedException("The specified type is not supported.");
        }
    }
}
