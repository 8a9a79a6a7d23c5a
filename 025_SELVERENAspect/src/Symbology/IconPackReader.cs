/*
 * Reads icon images from a zip icon pack that is kept open for the life of the reader. Each lookup
 * maps an icon type and size to a folder in the pack and filters entries by path prefix and name.
 * Matching entries are then loaded through GetIconFromZipFile, which extracts each entry once to a
 * temp file and makes Bitmaps from that file. File names are parsed as "<index>-<name>" by
 * GetIconNameandIndex. Failures are handled in different ways: some methods throw
 * IconPackException, and others log and return 0, null or a partial list. Dispose closes the zip
 * and deletes the extracted temp files.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using SELVEREN.Aspect.Features;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Storage;
using Ionic.Zip;

namespace SELVEREN.Aspect.Symbology
{
    public sealed class IconPackReader : IDisposable
    {

        /// <summary>
        /// Maps a zip entry name to the temp file it was extracted to, so each entry is written to
        /// disk at most once per reader. Dispose deletes these files.
        /// </summary>
        private readonly Dictionary<string, string> _tempFiles = new Dictionary<string, string>();
        /// <summary>
        /// Null after Dispose.
        /// </summary>
        private ZipFile _zipFile;

        public IconPackReader(string filePath)
        {
            // An empty path is also reported as ArgumentNullException.
            if (String.IsNullOrEmpty(filePath))
                throw new ArgumentNullException("filePath");

            if (!File.Exists(filePath))
                throw new ArgumentException("The icon pack file does not exist.", "filePath");

            _zipFile = ZipFile.Read(filePath);
        }

        /// <summary>
        ///     Gets the icon index of the specified part name.
        /// </summary>
        /// <param name="iconType">The type of icons being used.</param>
        /// <param name="iconSize">The size of the icon to get index for (10X10, 16X16, etc.).</param>
        /// <param name="partName">The name of the part to get the index for.</param>
        /// <returns>The icon index if the specified part is found, otherwise, 0.</returns>
        public int GetIconIndex(IconType iconType, IconSize iconSize, string partName)
        {
            try
            {
                var returnVal = 0;
                // Only appends when ".jpg" appears nowhere, so "Valve" becomes "Valve.jpg" but
                // "Valve.jpg.old" is left as is.
                if (!partName.Contains(".jpg"))
                {
                    partName += ".jpg";
                }
                // Zip entry names use '/', so the platform separator that Path.Combine inserted is
                // swapped. On Windows, "MapIcons\10x10" becomes "MapIcons/10x10".
                var directory = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
                // Matches only entries in the directory for this type and size whose file name is
                // the part name, alone or after its "index-" prefix.
                var filterPaths = (from e in _zipFile
                                   let name = Path.GetFileName(e.FileName)
                                   where e.FileName.StartsWith(directory + "/") && Path.HasExtension(e.FileName)
                                   && (name == partName || name.Substring(name.IndexOf('-') + 1) == partName)
                                   select e.FileName).ToList();
                // Each match overwrites returnVal, so with several matches the index of the last
                // one wins. With no match the result stays 0.
                foreach (var iconFilePath in filterPaths)
                {
                    var iconName = string.Empty;
                    GetIconNameandIndex(directory, iconFilePath, ref iconName, ref returnVal);
                }
                return returnVal;
            }
            catch (Exception)
            {
                // Any failure, including a matched name without a numeric "index-" prefix, is
                // rethrown as IconPackException and the original exception is dropped.
                throw new IconPackException("Could not get the icon index.  Invalid parameters or file does not exist.");
            }
        }
        public int TryGetIconIndex(string searchString)
        {
            try
            {
                var returnVal = 0;
                // Always searches the MapIcon 10x10 folder, whatever icon the caller wants.
                var directory = ConvertIconInfoToDirectory(IconType.MapIcon, IconSize.Size10X10).Replace(Path.DirectorySeparatorChar, '/');
                // searchString is a case-sensitive substring test on the whole entry path,
                // directory included.
                var filterPaths = _zipFile.Where(e => e.FileName.StartsWith(directory + "/") && e.FileName.Contains(searchString) && Path.HasExtension(e.FileName)).Select(e => e.FileName).ToList();
                foreach (var iconFilePath in filterPaths)
                {
                    var iconName = string.Empty;
                    // The parsed name is discarded, so only the index from the last match is
                    // returned.
                    GetIconNameandIndex(directory, iconFilePath.ToLower(), ref iconName, ref returnVal);
                }
                return returnVal;
            }
            catch (DirectoryNotFoundException e)
            {
                // Every failure is logged and 0 is returned; the specific catches behave like the
                // general one.
                ErrorLogger.Error(e.Message, e);
                return 0;
            }
            catch (UnauthorizedAccessException e)
            {
                ErrorLogger.Error(e.Message, e);
                return 0;
            }
            catch (IOException e)
            {
                ErrorLogger.Error(e.Message, e);
                return 0;
            }
            catch (Exception e)
            {
                ErrorLogger.Error(e.Message, e);
                return 0;
            }
        }
        public List<Bitmap> GetAllIconListForTypeAndSize(IconType iconType, IconSize iconSize)
        {
            try
            {
                var returnVal = new List<Bitmap>();
                var filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
                // Every entry with an extension under the folder prefix is extracted and loaded,
                // so large folders create many temp files.
                var containerPaths = _zipFile.Where(e => e.FileName.StartsWith(filePath) && Path.HasExtension(e.FileName)).Select(e => e.FileName).ToList();
                foreach (var containerPath in containerPaths)
                {
                    returnVal.Add(GetIconFromZipFile(containerPath));
                }
                return returnVal;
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
                var returnVal = new List<Bitmap>();
                var filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
                // A null or empty searchString returns every icon in the folder. The query runs
                // lazily as the loop enumerates it.
                var zipEntries = _zipFile.Where(e => (String.IsNullOrEmpty(searchString) || e.FileName.Contains(searchString)) && e.FileName.StartsWith(filePath) && Path.HasExtension(e.FileName));
                foreach (var zipEntry in zipEntries)
                {
                    returnVal.Add(GetIconFromZipFile(zipEntry.FileName));
                }
                return returnVal;
            }
            catch (Exception)
            {
                throw new IconPackException("Could not get icon list.  Invalid parameters or file does not exist.");
            }
        }
        public List<Bitmap> GetIconList(IconType iconType, IconSize iconSize, string[] iconNames, bool exactMatch)
        {
            var returnList = new List<Bitmap>();
            if (exactMatch)
            {
                // Exact mode adds one item per name, which is null when GetIcon cannot find it.
                // Non-exact mode adds every substring match for each name, so one icon can appear
                // more than once.
                returnList.AddRange(iconNames.Select(name => GetIcon(iconType, iconSize, name)));
            }
            else
            {
                foreach (var iconName in iconNames)
                {
                    returnList.AddRange(GetIconList(iconType, iconSize, iconName));
                }
            }
            return returnList;
        }


        /// <summary>
        /// Builds the folder with the platform separator, for example "MapIcons\10x10" on Windows,
        /// and callers replace it with '/'. An unknown type or size throws IconPackException.
        /// </summary>
        private static string ConvertIconInfoToDirectory(IconType iconType, IconSize iconSize)
        {
            var windowsDirectory = String.Empty;
            switch (iconType)
            {
                case IconType.MapIcon:
                    windowsDirectory = "MapIcons";
                    break;
                case IconType.PartUsageIcon:
                    windowsDirectory = "PartUsageIcons";
                    break;
                case IconType.PartBrowserIcon:
                    windowsDirectory = "PartBrowserIcons";
                    break;
                default:
                    throw new IconPackException("Invalid iconType");
            }
            switch (iconSize)
            {
                case IconSize.QVGA:
                    windowsDirectory = Path.Combine(windowsDirectory, "QVGA");
                    break;
                case IconSize.Size10X10:
                    windowsDirectory = Path.Combine(windowsDirectory, "10x10");
                    break;
                case IconSize.Size16X16:
                    windowsDirectory = Path.Combine(windowsDirectory, "16x16");
                    break;
                case IconSize.Size24X24:
                    windowsDirectory = Path.Combine(windowsDirectory, "24x24");
                    break;
                case IconSize.Size48X48:
                    windowsDirectory = Path.Combine(windowsDirectory, "48x48");
                    break;
                case IconSize.VGA:
                    windowsDirectory = Path.Combine(windowsDirectory, "VGA");
                    break;
                default:
                    throw new IconPackException("Invalid iconSize");
            }
            return windowsDirectory;
        }

        public Bitmap GetIcon(IconType iconType, IconSize iconSize, string name)
        {
            try
            {
                if (!name.Contains(".jpg"))
                {
                    name += ".jpg";
                }
                // A name that already holds a backslash is taken as a full entry path. Otherwise
                // it is placed in the folder for the type and size.
                var containerPath = name.Contains('\\') ? name : Path.Combine(ConvertIconInfoToDirectory(iconType, iconSize), name);
                if (!_zipFile.ContainsEntry(containerPath))
                {
                    //One last attempt, maybe the directory is improperly escaped
                    containerPath = containerPath.Replace("-", String.Empty);
                    // The retry strips every hyphen from the whole path, so
                    // "MapIcons\10x10\12-Valve.jpg" is tried as "MapIcons\10x10\12Valve.jpg".
                    if (!_zipFile.ContainsEntry(containerPath))
                    {
                        SELVEREN.Common.Logging.ErrorLogger.Error("Could not find requested icon " + name);
                        // A missing icon is logged and gives null rather than an exception; other
                        // errors are also logged and give null below.
                        return null;
                    }
                }
                return GetIconFromZipFile(containerPath);
            }
            catch (Exception ex)
            {
                SELVEREN.Common.Logging.ErrorLogger.Error(ex.Message, ex);
            }
            return null;
        }

        private Bitmap GetIconFromZipFile(string containerPath)
        {
            string filePath;
            // The first request for an entry extracts it under a random name in the temp folder,
            // and later requests reuse that file.
            if (!_tempFiles.ContainsKey(containerPath))
            {
                //extract to temp
                filePath = Path.Combine(Path.GetTempPath(), PathEx.Default.GetRandomFileName());
                using (var stream = new FileStream(filePath, FileMode.Create, FileAccess.Write))
                {
                    _zipFile[containerPath].Extract(stream);
                }
                _tempFiles.Add(containerPath, filePath);
            }
            else
            {
                //get for temp
                filePath = _tempFiles[containerPath];
            }
            // Each call returns a new Bitmap loaded from the temp file, even for a cached entry.
            return new Bitmap(filePath);
        }

        public Bitmap GetIcon(IconType iconType, IconSize iconSize, int id)
        {
            var filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');
            // For id 12 in MapIcon 10x10 the prefix is "MapIcons/10x10/12-", which matches
            // "12-Valve.jpg".
            var search = Path.Combine(filePath, id + "-").Replace(Path.DirectorySeparatorChar, '/');
            var filterPaths = _zipFile.Where(e => e.FileName.StartsWith(search) && Path.HasExtension(e.FileName)).Select(e => e.FileName).ToList();
            if (!filterPaths.Any())
            {
                // The second pass drops the hyphen, so "MapIcons/10x10/12" also matches names such
                // as "12.jpg" or "120-Pipe.jpg".
                search = Path.Combine(filePath, id.ToString(CultureInfo.InvariantCulture)).Replace(Path.DirectorySeparatorChar, '/');
                filterPaths = _zipFile.Where(e => e.FileName.StartsWith(search) && Path.HasExtension(e.FileName)).Select(e => e.FileName).ToList();
            }
            if (filterPaths.Any())
            {
                // Only the file name of the first match is passed on, and GetIcon rebuilds the
                // folder path from the type and size.
                var returnVal = GetIcon(iconType, iconSize, Path.GetFileName(filterPaths[0]));
                if (returnVal == null)
                {
                    // The last attempt accepts any entry in the folder whose path contains the
                    // id's digits anywhere.
                    filterPaths = _zipFile.Where(e => e.FileName.Contains(id.ToString()) && e.FileName.StartsWith(filePath) && Path.HasExtension(e.FileName)).Select(e => e.FileName).ToList();
                    returnVal = GetIcon(iconType, iconSize, Path.GetFileName(filterPaths[0]));
                }
                return returnVal;
            }
            return null;
        }

        public ObservableCollection<FeatureTypeIcon> GetPartTypeIcons(IconType iconType, IconSize iconSize, string searchString)
        {
            var returnVal = new ObservableCollection<FeatureTypeIcon>();
            try
            {
                var filePath = ConvertIconInfoToDirectory(iconType, iconSize).Replace(Path.DirectorySeparatorChar, '/');

                // The search text must end right before ".jpg", so "Valve" matches "12-Valve.jpg"
                // and "3-GateValve.jpg". An empty search matches every ".jpg" entry.
                List<string> filterPaths = (from p in _zipFile
                                            where p.FileName.Contains(searchString + ".jpg") && (p.FileName.StartsWith(filePath)) && Path.HasExtension(p.FileName)
                                            select p.FileName).ToList();
                foreach (var path in filterPaths)
                {
                    var image = GetIconFromZipFile(path);
                    var iconIndex = 0;
                    var iconName = string.Empty;
                    // A name without a numeric prefix throws here, and the method then returns
                    // only the icons collected before it.
                    GetIconNameandIndex(filePath, path, ref iconName, ref iconIndex);
                    returnVal.Add(new SELVEREN.Aspect.Features.FeatureTypeIcon(image, iconName, iconIndex));
                }
            }
            catch (DirectoryNotFoundException e)
            {
                ErrorLogger.Error(e.Message, e);
                return returnVal;
            }
            catch (UnauthorizedAccessException e)
            {
                ErrorLogger.Error(e.Message, e);
                return returnVal;
            }
            catch (IOException e)
            {
                ErrorLogger.Error(e.Message, e);
                return returnVal;
            }
            catch (Exception ex)
            {
                ErrorLogger.Error(ex.Message, ex);
                return returnVal;
            }
            return returnVal;
        }

        public ObservableCollection<FeatureTypeIcon> GetPartTypeIcons(IconType iconType, IconSize iconSize)
        {
            return GetPartTypeIcons(iconType, iconSize, string.Empty);
        }

        public string GetIconSource(IconType iconType, IconSize iconSize, FeatureTypeIcon featureTypeIcon)
        {
            // Rebuilds "<index>-<name>.jpg" without checking the pack. Index 12 and name "Valve"
            // give "MapIcons\10x10\12-Valve.jpg" on Windows, keeping the platform separator.
            var directoryPath = featureTypeIcon.IconIndex + "-" + featureTypeIcon.IconName;
            try
            {
                if (!directoryPath.Contains(".jpg"))
                {
                    directoryPath += ".jpg";
                }
                var containerPath = directoryPath.Contains('\\') ? directoryPath :
                    Path.Combine(ConvertIconInfoToDirectory(iconType, iconSize), directoryPath);

                return containerPath;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Takes the text before the first '-' as the index and the rest as the name, so
        /// "MapIcons/10x10/12-Valve.jpg" gives 12 and "Valve". Without a '-', IndexOf returns -1
        /// and Substring throws. A non-numeric prefix makes int.Parse throw.
        /// </summary>
        private static void GetIconNameandIndex(string filepath, string iconFilePath, ref string iconName, ref int iconIndex)
        {
            var fileName = Path.GetFileNameWithoutExtension(iconFilePath);
            if (string.IsNullOrEmpty(fileName))
            {
                // Reached only when the path ends in a separator, in which case the folder prefix
                // is cut off by its length instead.
                fileName = iconFilePath.Remove(0, filepath.Length);
            }
            var iconInfo = fileName.IndexOf('-');
            iconIndex = int.Parse(fileName.Substring(0, iconInfo));
            iconName = fileName.Substring(iconInfo + 1);
        }


        /// <summary>
        /// Closes the zip first, then deletes the temp files. A file that cannot be deleted, for
        /// example one still held by a live Bitmap, stays in the temp folder. A second call does
        /// nothing more, because the zip is null and the map is empty.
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
                foreach (var fileValue in _tempFiles.Values)
                {
                    try
                    {
                        File.Delete(fileValue);
                    }
                    catch
                    {
                        //file still open, ignore
                    }
                }
                _tempFiles.Clear();
            }
        }
    }
}
