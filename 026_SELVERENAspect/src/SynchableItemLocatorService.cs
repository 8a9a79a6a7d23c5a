using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Projects;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect
{
    /// <summary>
    /// A service to encapsulate all file and directory naming for any search item.
    /// </summary>
    public class SynchableItemLocatorService<T> where T : SynchableItemInfo
    {
        /// <summary>
        /// Gets the path to the backup file (.ljmz) if a item is in the middle of synching.
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="itemName">The name of the item.</param>
        /// <returns>The path to the backup file.</returns>
        public string GetItemBackupPath(string itemDirectory, string itemName)
        {
            // Only the path is formed; nothing checks that the backup file exists.
            // Culture-invariant formatting keeps the name identical on any device locale.
            return Path.Combine(itemDirectory,
                string.Format(CultureInfo.InvariantCulture, "{0}.{1}", itemName, FileExtensions.Backup));
        }

        /// <summary>
        /// Gets the path to the backup file (.ljmz) if a item is in the middle of synching.
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="directoryProvider">The directory provider which the containing 
        /// folder of file resides.</param>
        /// <returns>The path to the backup file.</returns>
        public string GetItemBackupPath(string itemDirectory, IDirectory directoryProvider)
        {
            // A missing item directory yields an empty string rather than an exception, so callers
            // must test for empty before using the result.
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            // Despite the variable name these are file paths. If several backup files exist, which
            // one comes first depends on the provider's listing order.
            var directories = directoryProvider.GetFiles(itemDirectory, string.Format(
                CultureInfo.InvariantCulture, 
                "*.{0}", FileExtensions.Backup));
            if (directories.Length > 0)
            {
                // Only the first match is returned; any other backup files in the directory are
                // ignored.
                return directories[0];
            }
            return string.Empty;
        }

        /// <summary>
        /// Gets all the item directories in application data that are in the specified directory.
        /// In other words, this method will return all directories in your specified path whose names are a valid GUID.
        /// </summary>
        /// <param name="allItemsDirectory">The directory in application data to search for item directories.</param>
        /// <param name="directoryProvider">The directory provider to use when making search or IO calls.</param>
        /// <returns>A list of full paths to item directories in 
        /// the specified directory in application data.</returns>
        public List<string> GetItemDirectories(string allItemsDirectory, IDirectory directoryProvider)
        {
            var itemDirectories = new List<string>();
            // A missing root directory is treated as having no items, not as an error.
            if (!directoryProvider.Exists(allItemsDirectory))
            {
                // No directory found for the items, return with empty collection.
                return itemDirectories;
            }

            var directories = directoryProvider.GetDirectories(allItemsDirectory);
            foreach (var directory in directories)
            {
                // GetFileName on a directory path without a trailing separator returns the last
                // folder name, e.g. "C:\Data\03a79f0b-800c-444e-9c58-2ad2516bee49" gives the GUID
                // text.
                var dirName = Path.GetFileName(directory);
                if (!string.IsNullOrEmpty(dirName))
                {
                    // GUIDs are named using this format: 03a79f0b-800c-444e-9c58-2ad2516bee49
                    Guid result;
                    // The Guid constructor is used as the validity test. A FormatException
                    // excludes the folder, so stray folders under the root are silently skipped.
                    try
                    {
                        result = new Guid(dirName);

                        // If we make it this far, we found a GUID! Add it to the list.
                        itemDirectories.Add(directory);
                    }
                    catch (FormatException)
                    {
                        // Directory name is not a GUID, proceed with next directory.
                    }
                }
            }

            return itemDirectories;
        }

        /// <summary>
        /// Gets the full path of a item's directory in a particular hierarchical 
        /// data directory, given the search item's ID.
        /// </summary>
        /// <param name="itemsDirectory">The full path to the data directory that 
        /// is searched for child item directories.</param>
        /// <param name="itemId">The ID of the item.</param>
        /// <returns>The full path to the specified directory.</returns>
        public string GetItemDirectoryPath(string itemsDirectory, Guid itemId)
        {
            // Guid.ToString() gives the lowercase hyphenated form, which the folder must match for
            // lookups such as ItemDirectoryExists.
            return Path.Combine(itemsDirectory, itemId.ToString());
        }

        /// <summary>
        /// Gets the paths to the item files (e.g. proj, jmz) in a specified directory.
        /// </summary>
        /// <param name="itemsDirectory">A full path to a particular search item directory
        /// under your hierarchical application data directory.</param>
        /// <param name="directoryProvider">The directory provider to use when making search calls
        /// (not the actual path).</param>
        /// <returns>The project files in the directory with the extension specified.</returns>
        public string[] GetItemFilePaths(string itemsDirectory, IDirectory directoryProvider)
        {
            if (directoryProvider.Exists(itemsDirectory))
            {
                // The extension depends on T, so this throws NotSupportedException for any T other
                // than ProjectInfo or CatalogInfo.
                return directoryProvider.GetFiles(itemsDirectory, "*." + SynchableItemLocatorService<T>.GetItemFileExtension());
            }
            // A missing directory gives an empty array, not null, so callers can enumerate the
            // result without a check.
            return new string[]{};
        }

        /// <summary>
        /// Gets the GUID of the item whose files are under the specified directory.
        /// </summary>
        /// <param name="itemDirectory">The file path of the item's directory.</param>
        /// <returns>The GUID of the item.</returns>
        public Guid GetItemIdFromItemDirectoryName(string itemDirectory)
        {
            var directoryName = Path.GetFileName(itemDirectory);
            // A path ending in a separator has an empty file name, so it is rejected here before
            // the GUID parse.
            if (string.IsNullOrEmpty(directoryName))
            {
                throw new ArgumentException("The specified directory is not a valid project directory");
            }

            // Any parse failure, including null or wrong-format text, is turned into
            // ArgumentException, so callers only need to handle one exception type.
            try
            {
                var id = new Guid(directoryName);
                return id;
            }
            catch (Exception)
            {
                throw new ArgumentException("The specifid directory is not a valid project directory");
            }
        }

        /// <summary>
        /// Gets the path to the item info file (.proj/.catinfo).
        /// </summary>
        /// <param name="itemsDirectory">The file path to the 
        /// directory where item directories exist.</param>
        /// <param name="itemInfo">The information about the item that 
        /// will have its path completed.</param>
        /// <returns>The item info path for the item.</returns>
        public string GetItemInfoPath(string itemsDirectory, T itemInfo)
        {
            // Append the item ID to the directory that contained the item info.
            var itemDir = this.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);

            // Get name of item and append to search item's directory to form the full path.
            return this.GetItemInfoPath(itemDir, itemInfo.Name);
        }

        /// <summary>
        /// Gets the path of the item info file (.proj, .catinfo) given the item name.
        /// </summary>
        /// <param name="itemDirectory">The directory which houses the item.</param>
        /// <param name="itemName">The name of the item.</param>
        /// <returns>The path to the item info file.</returns>
        public string GetItemInfoPath(string itemDirectory, string itemName)
        {
            // Unlike the backup path, this format uses the current culture; with two plain strings
            // the result is the same.
            return Path.Combine(itemDirectory, string.Format("{0}.{1}", itemName, FileExtensions.ItemInfo));
        }

        /// <summary>
        /// Gets the path to the project info file (.proj/catinfo).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="directoryProvider">The directory provider which the containing 
        /// folder of file resides.</param>
        /// <returns>The item info path for the item.</returns>
        public string GetItemInfoPath(string itemDirectory, IDirectory directoryProvider)
        {
            // Same convention as the other directory lookups: a missing directory or no match both
            // give an empty string.
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            var paths = directoryProvider.GetFiles(itemDirectory, string.Format(
                CultureInfo.InvariantCulture,
                "*.{0}",
                FileExtensions.ItemInfo));
            if (paths.Length > 0)
            {
                return paths[0];
            }
            return string.Empty;
        }

        /// <summary>
        /// Gets the name of the item from the item's file name (e.g. db_2008_cat)
        /// </summary>
        /// <param name="itemDirectory">The item's directory.</param>
        /// <param name="directoryProvider">The provider to use when searching for the item file.</param>
        /// <returns>The item's name (e.g. db_2008_cat)</returns>
        public string GetItemNameFromItemFileName(string itemDirectory, IDirectory directoryProvider)
        {
            // Get the path to the item file.
            var fileName = GetItemPath(itemDirectory, directoryProvider);

            // Chop off the file name without extension.
            var fileNameWithoutExt = Path.GetFileNameWithoutExtension(fileName);
            // If no item file is found GetItemPath returns an empty string, and the name returned
            // here is then empty too.
            return fileNameWithoutExt;
        }

        /// <summary>
        /// Gets the path to the item file (.jmz or .proj).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="directoryProvider">The directory provider which the containing 
        /// folder of file resides.</param>
        /// <returns>The item path for the item.</returns>
        public string GetItemPath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            // The search pattern is built from T, e.g. "*." plus the Project extension when T is
            // ProjectInfo.
            var paths = directoryProvider.GetFiles(itemDirectory, string.Format(
                CultureInfo.InvariantCulture,
                "*.{0}",
                SynchableItemLocatorService<T>.GetItemFileExtension()));
            if (paths.Length > 0)
            {
                return paths[0];
            }
            return string.Empty;
        }

        /// <summary>
        /// Gets the path to the item file (.jmz).
        /// </summary>
        /// <param name="itemsDirectory">The file path to the 
        /// directory where item directories exist.</param>
        /// <param name="itemInfo">The information about the item that 
        /// will have its path completed.</param>
        /// <returns>The item path for the item.</returns>
        public string GetItemPath(string itemsDirectory, T itemInfo)
        {
            // Append the item ID to the directory that contained the item info.
            var itemDir = this.GetItemDirectoryPath(itemsDirectory, itemInfo.Id);

            // Get name of item and append to search item's directory to form the full path.
            return this.GetItemPath(itemDir, itemInfo.Name);
        }

        /// <summary>
        /// Gets the path to the item file (.jmz/.proj) from it's name.
        /// </summary>
        /// <param name="itemDirectory">The directory which houses the item.</param>
        /// <param name="itemName">The name of the item.</param>
        /// <returns>The path to the item file.</returns>
        public string GetItemPath(string itemDirectory, string itemName)
        {
            // The path is built from the name alone, e.g. itemDirectory\db_2008_cat.<ext>; nothing
            // checks that the file exists.
            return Path.Combine(itemDirectory,
                string.Format("{0}.{1}", itemName, SynchableItemLocatorService<T>.GetItemFileExtension()));
        }
        /// <summary>
        /// Gets the path to the sync lock file (.sync).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="directoryProvider">The directory provider which the containing 
        /// folder of file resides.</param>
        /// <returns>The project sync path for the item.</returns>
        public string GetItemSyncFilePath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            // This looks for any file with the Synching extension, which is separate from the
            // fixed "sync.lock" name from GetSyncLockPath.
            var paths = directoryProvider.GetFiles(itemDirectory, string.Format(
                CultureInfo.InvariantCulture,
                "*.{0}",
                FileExtensions.Synching));
            if (paths.Length > 0)
            {
                return paths[0];
            }
            return string.Empty;
        }

        /// <summary>
        /// Gets the path to the item info file (.xml).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="itemName">The name of the item.</param>
        /// <returns>The version info path for the item.</returns>
        public string GetItemVersionInfoPath(string itemDirectory, string itemName)
        {
            return Path.Combine(itemDirectory,
                string.Format("{0}.{1}", itemName, FileExtensions.ProjectVersionInfo));
        }

        /// <summary>
        /// Gets the path to the version info file (.xml).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <param name="directoryProvider">The directory provider which the containing 
        /// folder of file resides.</param>
        /// <returns>The version info path for the item.</returns>
        public string GetItemVersionInfoPath(string itemDirectory, IDirectory directoryProvider)
        {
            if (!directoryProvider.Exists(itemDirectory))
            {
                return string.Empty;
            }

            // Despite the variable name these are file paths; only the first match is used.
            var directories = directoryProvider.GetFiles(itemDirectory, string.Format(
                CultureInfo.InvariantCulture, 
                "*.{0}", FileExtensions.ProjectVersionInfo));
            if (directories.Length > 0)
            {
                return directories[0];
            }
            return string.Empty;
        }

        /// <summary>
        /// Gets the path to the item info file (.xml).
        /// </summary>
        /// <param name="itemInfo">The information about the item to locate.</param>
        /// <param name="itemsDirectory">The directory where all the sub-directories for items should reside.</param>
        /// <returns>The version info path for the item.</returns>
        public string GetItemVersionInfoPath(string itemsDirectory, T itemInfo)
        {
            // The layout is itemsDirectory\<id>\<name>.<version extension>, the same as the other
            // path builders that take an item info.
            var dir = GetItemDirectoryPath(itemsDirectory, itemInfo.Id);
            return GetItemVersionInfoPath(dir, itemInfo.Name);
        }

        /// <summary>
        /// Gets the path to the open lock file (.lock).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <returns>The lock file path for the item.</returns>
        public string GetOpenLockPath(string itemDirectory)
        {
            // The lock name is fixed, so there is at most one open lock per item directory,
            // whatever the item's name.
            return Path.Combine(itemDirectory, "open.lock");
        }

        /// <summary>
        /// Gets the path to the sync lock file (.lock).
        /// </summary>
        /// <param name="itemDirectory">The item's top-level directory.</param>
        /// <returns>The lock file path for the item.</returns>
        public string GetSyncLockPath(string itemDirectory)
        {
            // Also a fixed name, separate from "open.lock", so open and sync locks can exist at
            // the same time.
            return Path.Combine(itemDirectory, "sync.lock");
        }

        /// <summary>
        /// Returns true if the directory for the specified item exists, otherwise false.
        /// </summary>
        /// <param name="itemsDirectory">The path to the directory which houses the item's directory.</param>
        /// <param name="itemId">The item's ID.</param>
        /// <param name="directoryProvider">The provider to use for checking the existence of the item.</param>
        /// <returns>True if the directory for the specified item exists, otherwise false.</returns>
        public bool ItemDirectoryExists(string itemsDirectory, Guid itemId, IDirectory directoryProvider)
        {
            var itemDirectory = GetItemDirectoryPath(itemsDirectory, itemId);
            return directoryProvider.Exists(itemDirectory);
        }


        /// <summary>
        /// Language design for generics is so poor.  
        /// Hack job to get the extension we need.
        /// </summary>
        /// <returns>The extension from file extensions</returns>
        private static string GetItemFileExtension()
        {
            // T's type is matched exactly, so a subclass of ProjectInfo or CatalogInfo is not
            // recognised and falls through to the exception.
            var containerType = typeof(T);
            if (containerType == typeof(ProjectInfo))
            {
                return FileExtensions.Project;
            }
            if (containerType == typeof(CatalogInfo))
            {
                return FileExtensions.Catalog;
            }
            throw new NotSupportedException("The specified type is not supported.");
        }


    }


}
