/*
 * Builds pack URIs that point to png icons under Images/Icons in the application's resources and
 * loads them as BitmapImage objects. One overload picks a pixel-size folder, one reads straight
 * from the icon folder, and one reads from a named subfolder. Only the subfolder overload catches
 * load errors; it logs them and returns null.
 */
namespace SELVEREN.Aspect.Desktop.ViewResources
{
    using System;
    using System.Globalization;
    using System.IO;
    using System.Windows.Media.Imaging;
    using Common.Logging;

    public static class ViewIconHelper
    {
        #region Constants (3) 

        private const string UriBase = "pack://application:,,,/";
        private const string IconBase = "Images/Icons";
        private const string IconExtension = "png";

        #endregion Constants 

        #region Methods (4) 

        public static BitmapImage GetIcon(IconSize iconSize, string iconName)
        {
            var uriString = string.Format(CultureInfo.InvariantCulture, "{0}{1}/{2}/{3}.{4}", UriBase, IconBase, GetIconSizeString(iconSize), iconName, IconExtension);
            var u = new Uri(uriString);
            var result = new BitmapImage(u);
            return result;
        }

        public static BitmapImage GetIcon(string iconName)
        {
            var uriString = string.Format(CultureInfo.InvariantCulture, "{0}{1}/{2}.{3}", UriBase, IconBase, iconName, IconExtension);
            var u = new Uri(uriString);
            var result = new BitmapImage(u);
            return result;
        }

        public static BitmapImage GetIcon(string iconName, string subDirectory)
        {
            // Placeholder {4} puts subDirectory between the icon folder and the file name, so the
            // name "x" with "Toolbar" gives .../Images/Icons/Toolbar/x.png.
            var uriString = string.Format(CultureInfo.InvariantCulture, "{0}{1}/{4}/{2}.{3}", UriBase, IconBase, iconName, IconExtension, subDirectory);
            var u = new Uri(uriString);

            // Only an IOException is caught; it is logged and null is returned, so callers of this
            // overload must handle a null image. Any other exception still reaches the caller.
            try
            {
                var result = new BitmapImage(u);
                return result;
            }
            catch (IOException ex)
            {
                ErrorLogger.Error(ex.Message, ex);
            }

            return null;
        }

        /// <summary>
        /// Each listed size maps to its pixel-count folder name, and unlisted values give an empty
        /// string.
        /// </summary>
        private static string GetIconSizeString(IconSize iconSize)
        {
            switch (iconSize)
            {
                case IconSize.I16:
                    return "16";
                case IconSize.I20:
                    return "20";
                case IconSize.I24:
                    return "24";
                case IconSize.I32:
                    return "32";
                case IconSize.I40:
                    return "40";
                case IconSize.I48:
                    return "48";
                case IconSize.I64:
                    return "64";
                case IconSize.I128:
                    return "128";
                default:
                    return string.Empty;
            }
        }

        #endregion Methods 

    }
}
