using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using Ionic.Zip;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;

namespace SELVEREN.Aspect.Symbology
{
    public sealed class IconPackReader : IDisposable
    {
        #region Fields (2)

        //This disposable object is disposed in the Dispose method
        private ZipFile _zipFile;

        /// <summary>
        /// Maps a zip entry path to the temp file that entry was extracted to, so each entry is
        /// written to disk at most once per reader.
        /// </summary>
        private readonly Dictionary<string, string> _tempFiles = new Dictionary<string, string>();

        #endregion Fields

        #region Constructors (1)

        public IconPackReader(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                throw new ArgumentNullException("filePath");
            }

            if (!File.Exists(filePath))
            {
                throw new ArgumentException("The icon pack file does not exist.", "filePath");
            }

            _zipFile = ZipFile.Read(filePath);
        }

        #endregion Constructors

        #region Methods (11)

        // Public Methods (8)

        public int GetIconIndex(IconType iconType, IconSize iconSize, string partName)
        {
            try
            {
                int iconIndex = 0;
                if (!partName.Contains(".jpg"))
                {
                    partName += ".jpg";
                }

                // Zip entry names use '/', so the OS separator added by Path.Combine is replaced.
                // For example, MapIcon with Size16X16 becomes "MapIcons/16x16".
                string filepath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
                // Matches only entries under the type and size folder whose file name is the part
                // name, with or without a "<number>-" prefix.
                List<string> entryList = (from e in _zipFile
                                          let name = Path.GetFileName(e.FileName)
                                          where e.FileName.StartsWith(filepath + "/") && Path.HasExtension(e.FileName)
                                          && (name == partName || name.Substring(name.IndexOf('-') + 1) == partName)
                                          select e.FileName).ToList();

                // Each match overwrites iconIndex, so the last match in zip order wins, and no
                // match returns 0. For "Valve", the entry "MapIcons/10x10/12-Valve.jpg" gives 12.
                // An entry named just "Valve.jpg" also matches, but has no dash, so parsing fails
                // and the method throws IconPackException.
                foreach (string file in entryList)
                {
                    string iconName = string.Empty;
                    GetIconNameandIndex(filepath, file, ref iconName, ref iconIndex);
                }

                return iconIndex;
            }
            catch (Exception)
            {
                throw new IconPackException("Could not get the icon index.  Invalid parameters or file does not exist.");
            }
        }

        public int TryGetIconIndex(string searchString)
        {
            try
            {
                int iconIndex = 0;
                // The folder is always MapIcons/10x10, whatever icon is wanted. searchString is a
                // case-sensitive substring test on the full entry path.
                string filepath = ConvertIconInfoToDirectory(IconType.MapIcon, IconSize.Size10X10).Replace(Path.DirectorySeparatorChar, '/');
 
                List<string> entryList = (from e in _zipFile
                                          where e.FileName.StartsWith(filepath + "/") && e.FileName.Contains(searchString) && Path.HasExtension(e.FileName)
                                          select e.FileName).ToList();

                foreach (string file in entryList)
                {
                    string iconName = string.Empty;
                    // The path is lowercased before parsing, which only affects the name part that
                    // callers here discard.
                    GetIconNameandIndex(filepath, file.ToLower(), ref iconName, ref iconIndex);
                }

                return iconIndex;
            }
            catch (DirectoryNotFoundException exception)
            {
                ErrorLogger.Error(exception.Message, exception);
                return 0;
            }
            catch (UnauthorizedAccessException exception)
            {
                ErrorLogger.Error(exception.Message, exception);
                return 0;
            }
            catch (IOException exception)
            {
                ErrorLogger.Error(exception.Message, exception);
                return 0;
            }
            catch (Exception exception)
            {
                ErrorLogger.Error(exception.Message, exception);
                // Every failure is logged and returns 0, the same value as when nothing matched.
                return 0;
            }
        }

        public List<Bitmap> GetAllIconListForTypeAndSize(IconType iconType, IconSize iconSize)
        {
            try
            {
                List<Bitmap> iconList = new List<Bitmap>();
                string filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
                // Unlike GetIconIndex, the prefix has no trailing '/', and the extension test
                // skips folder entries. Each match becomes a Bitmap the caller must dispose.
                var entries = (from e in _zipFile
                               where e.FileName.StartsWith(filePath) && Path.HasExtension(e.FileName)
                               select e.FileName).ToList();

                foreach (string entry in entries)
                {
                    iconList.Add(GetIconFromZipFile(entry));
                }

                return iconList;
            }
            catch (Exception)
            {
                throw new IconPackException("Could not get icon list.  Invalid parameters or file does not exist.");
            }
        }

        public List<Bitmap> GetIconList(IconType iconType, IconSize iconSize, string searchString)
        {
            try
            {
                List<Bitmap> iconList = new List<Bitmap>();
                string filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
                // searchString may match anywhere in the entry path, including the folder names,
                // so a search such as "Icons" matches every entry under the prefix. The query runs
                // lazily while the loop reads it.
                var entries = from e in _zipFile
                              where e.FileName.StartsWith(filePath) && e.FileName.Contains(searchString) && Path.HasExtension(e.FileName)
                              select e;

                foreach (ZipEntry entry in entries)
                {
                    iconList.Add(GetIconFromZipFile(entry.FileName));
                }

                return iconList;
            }
            catch (Exception)
            {
                throw new IconPackException("Could not get icon list.  Invalid parameters or file does not exist.");
            }
        }

        /// <summary>
        /// Get a set of icons based on provided icon names
        /// </summary>
        /// <param name="iconType">Type of the icon.</param>
        /// <param name="iconSize">Size of the icon.</param>
        /// <param name="iconNames">The icon names.</param>
        /// <param name="exactMatch">Whether the names should be an exact match or whether they just need to match the string.</param>
        /// <returns></returns>
        public List<Bitmap> GetIconList(IconType iconType, IconSize iconSize, string[] iconNames, bool exactMatch)
        {
            // Exact names go through GetIcon, which returns null for a miss, so the list can hold
            // nulls. Partial names can add any number of icons each, including the same icon more
            // than once.
            List<Bitmap> icons = new List<Bitmap>();

            if (exactMatch)
            {
                icons.AddRange(iconNames.Select(name => GetIcon(iconType, iconSize, name)));
            }
            else
            {
                foreach (string iconName in iconNames)
                {
                    icons.AddRange(GetIconList(iconType, iconSize, iconName));
                }
            }

            return icons;
        }

        /// <summary>
        /// The result uses the OS separator from Path.Combine. Most callers convert it to '/', but
        /// GetIcon(name) passes it on unchanged.
        /// </summary>
        private static string ConvertIconInfoToDirectory(IconType iconType, IconSize iconSize)
        {
            string iconDirectory = string.Empty;
            switch (iconType)
            {
                case IconType.MapIcon:
                    iconDirectory = "MapIcons";
                    break;
                case IconType.PartUsageIcon:
                    iconDirectory = "PartUsageIcons";
                    break;
                case IconType.PartBrowserIcon:
                    iconDirectory = "PartBrowserIcons";
                    break;
                default:
                    throw new IconPackException("Invalid iconType");
            }

            switch (iconSize)
            {
                case IconSize.QVGA:
                    iconDirectory = Path.Combine(iconDirectory, "QVGA");
                    break;
                case IconSize.Size10X10:
                    iconDirectory = Path.Combine(iconDirectory, "10x10");
                    break;
                case IconSize.Size16X16:
                    iconDirectory = Path.Combine(iconDirectory, "16x16");
                    break;
                case IconSize.Size24X24:
                    iconDirectory = Path.Combine(iconDirectory, "24x24");
                    break;
                case IconSize.Size48X48:
                    iconDirectory = Path.Combine(iconDirectory, "48x48");
                    break;
                case IconSize.VGA:
                    iconDirectory = Path.Combine(iconDirectory, "VGA");
                    break;
                default:
                    throw new IconPackException("Invalid iconSize");
            }

            return iconDirectory;
        }

        public Bitmap GetIcon(IconType iconType, IconSize iconSize, string name)
        {
            try
            {
                //If it does not end with jpg, give it the filename
                if (!name.Contains(".jpg"))
                {
                    name += ".jpg";
                }

                // A name that already contains the OS separator is taken as a full entry path, and
                // the type and size are ignored.
                string iconEntryPath = (!name.Contains(Path.DirectorySeparatorChar)) ? Path.Combine(ConvertIconInfoToDirectory(iconType, iconSize), name) : name;

                //path with hypen has precedent
                if (!_zipFile.ContainsEntry(iconEntryPath))
                {
                    //try the no hypen for older icon packs
                    iconEntryPath = iconEntryPath.Replace("-", string.Empty);
                    if (!_zipFile.ContainsEntry(iconEntryPath))
                    {
                        ErrorLogger.Error("Could not find requested icon " + name);
                        return null;
                    }
                }

                return GetIconFromZipFile(iconEntryPath);
            }
            catch (Exception exception)
            {
                // Any failure, including a missing entry, is logged and gives null instead of
                // throwing.
                ErrorLogger.Error(exception.Message, exception);
                return null;
            }
        }

        private Bitmap GetIconFromZipFile(string containerPath)
        {
            string filePath;

            if (!_tempFiles.ContainsKey(containerPath))
            {
                // A random name in the user's temp folder is used, so extracted icons from
                // different readers do not collide.
                filePath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), PathEx.Default.GetRandomFileName());

                using (FileStream fs = new FileStream(filePath, FileMode.Create, FileAccess.Write))
                {
                    // Unzipping to memory and loading to bitmap causes Bitmap to throw OOM. We unzip to file and read instead.
                    _zipFile[containerPath].Extract(fs);
                } 

                _tempFiles.Add(containerPath, filePath);
            }
            else
            {
                filePath = _tempFiles[containerPath];
            }
            // Every call returns a new Bitmap, even for a cached entry, and the caller must
            // dispose it.
            return new Bitmap(filePath);
        }

        /// <summary>
        /// This method tries to look up the bitmap by name.  If that does not succeed, it tries to look it up by id.  This is useful for backwards compatibility reasons. 
        /// </summary>
        /// <param name="iconType"></param>
        /// <param name="iconSize"></param>
        /// <param name="id"></param>
        /// <returns></returns>
        public Bitmap GetIcon(IconType iconType, IconSize iconSize, int id)
        {
            string filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
            
            // first try the new naming system
            string search = Path.Combine(filePath, id + "-").Replace(Path.DirectorySeparatorChar, '/');
            // For id 7 with MapIcons and 10x10, the prefix is "MapIcons/10x10/7-". This finds only
            // files that use the dashed naming.
            List<string> entries = (from e in _zipFile where e.FileName.StartsWith(search) && Path.HasExtension(e.FileName) select e.FileName).ToList();
            
            // try the old naming system
            if (!entries.Any())
            {
                search = Path.Combine(filePath, id.ToString(CultureInfo.InvariantCulture)).Replace(Path.DirectorySeparatorChar, '/');
                entries = (from e in _zipFile where e.FileName.StartsWith(search)
                           && Path.HasExtension(e.FileName) select e.FileName).ToList();
            }
            
            if (entries.Any())
            {
                // at this point we are in some cases returning icons with potentially a different id if the icon pack only contains one of those. 
                Bitmap icon = GetIcon(iconType, iconSize, Path.GetFileName(entries[0]));
                if (icon == null)
                {
                    // Try to get the images containing the specified id. This is a fix for the old-style icons.
                    entries = (from e in _zipFile
                               where e.FileName.Contains(id.ToString()) && e.FileName.StartsWith(filePath) && Path.HasExtension(e.FileName)
                               select e.FileName).ToList();

                    icon = GetIcon(iconType, iconSize, Path.GetFileName(entries[0]));
                }
                return icon;
            }
            
            return null;
        }

        /// <summary>
        /// Example: "MapIcons/10x10/12-Valve.jpg" gives index 12 and name "Valve". A name without a
        /// dash makes Substring(0, -1) throw. Callers in this file discard iconName.
        /// </summary>
        private static void GetIconNameandIndex(string filepath, string iconFilePath, ref string iconName, ref int iconIndex)
        {
            //Get the name
            string name = Path.GetFileNameWithoutExtension(iconFilePath);
            if (string.IsNullOrEmpty(name))
            {
                name = iconFilePath.Remove(0, filepath.Length);
            }

            //Get the icon array index
            int dashIndex = name.IndexOf('-');
            iconIndex = int.Parse(name.Substring(0, dashIndex));

            //Get the icon name
            iconName = name.Substring(dashIndex + 1);
        }

        /// <summary>
        /// A second call finds the zip already null and the cache empty, so it does nothing.
        /// </summary>
        public void Dispose()
        {
            if (_zipFile != null)
            {
                _zipFile.Dispose();
                _zipFile = null;
            }

            if (_tempFiles != null)
            {
                foreach (string file in _tempFiles.Values)
                {
                    try
                    {
                        // Delete errors are ignored. This includes a temp file still locked
                        // because a returned Bitmap was built from it.
                        File.Delete(file);
                    }
                    catch
                    {
                    }    
                }
                _tempFiles.Clear();
            }
        }

        #endregion Methods
    }
}
