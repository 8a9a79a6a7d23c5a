namespace SELVEREN.Aspect.Symbology
{
    using System;
    using System.Drawing;

    /// <summary>
    /// Converts a Color into a Web-style hex color.
    /// </summary>
    public static class ColorHelper
    {
        private static readonly Random RandomGenerator = new Random();

        /// <summary>
        /// Converts the color to a hex-style color.
        /// </summary>
        /// <param name="color">The color to convert.</param>
        /// <returns>A hex-style color.</returns>
        public static string ToHexColorString(this Color color)
        {
            // X2 pads every channel to two uppercase hex digits, so for example R=12, G=167, B=0
            // gives "#0CA700"; alpha is dropped.
            return string.Format("#{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B);
        }

        /// <summary>
        /// Converts a string into a valid Color system-value.
        /// </summary>
        /// <param name="hexString">The color hex representation to parse.</param>
        /// <returns>A color system-color value.</returns>
        public static Color GetColorFromHexString(string hexString)
        {
            // Strings shorter than six characters after the '#' is removed give Color.Empty; extra
            // characters past six are ignored.
            var stripped = hexString.TrimStart(new[] { '#' });

            if (stripped.Length < 6)
            {
                return Color.Empty;
            }

            // A non-hex character makes int.Parse throw FormatException, and a null hexString
            // throws on TrimStart.
            var red = int.Parse(stripped.Substring(0, 2), System.Globalization.NumberStyles.HexNumber);
            var green = int.Parse(stripped.Substring(2, 2), System.Globalization.NumberStyles.HexNumber);
            var blue = int.Parse(stripped.Substring(4, 2), System.Globalization.NumberStyles.HexNumber);

            return Color.FromArgb(red, green, blue);
        }

        /// <summary>
        /// Gets a random color hex string.
        /// </summary>
        /// <returns>A random color hex string.</returns>
        public static string GetRandomColorAsHexString()
        {
            return ToHexColorString(GetRandomColor());
        }

        /// <summary>
        /// Gets a random color.
        /// </summary>
        /// <returns>A random color.</returns>
        public static Color GetRandomColor()
        {
            // The upper bound of Next is exclusive, so 256 gives each channel the full 0-255
            // range.
            var red = RandomGenerator.Next(0, 256);
            var green = RandomGenerator.Next(0, 256);
            var blue = RandomGenerator.Next(0, 256);

            return Color.FromArgb(red, green, blue);
        }
    }
}
