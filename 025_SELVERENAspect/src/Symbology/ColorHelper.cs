/*
 * Converts between colours and "#RRGGBB" strings, makes random opaque colours, and caches one
 * solid brush per colour string. The cache lives in a static dictionary shared by all callers.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;
using Color=System.Windows.Media.Color;
using SolidColorBrush=System.Windows.Media.SolidColorBrush;

namespace SELVEREN.Aspect.Symbology
{
    public static class ColorHelper
    {
        private static readonly Random RandomGenerator = new Random();
        private static readonly Dictionary<string, Brush> Brushes = new Dictionary<string, Brush>();

        public static string ToHexColorString(this Color color)
        {
           // Alpha is dropped; only red, green and blue are written as two uppercase hex digits
           // each.
           return string.Format("#{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B);
        }

        public static Color GetColorFromHexString(string hexString)
        {
            string hex = hexString.TrimStart(new[] { '#' });
            // Any leading '#' characters are trimmed first; fewer than six digits left gives
            // Transparent instead of an exception.
            if (hex.Length < 6) return Colors.Transparent;

            byte r = Byte.Parse(hex.Substring(0, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
            byte g = Byte.Parse(hex.Substring(2, 2), System.Globalization.NumberStyles.AllowHexSpecifier);
            byte b = Byte.Parse(hex.Substring(4, 2), System.Globalization.NumberStyles.AllowHexSpecifier);

            // Only the first six digits are read, so alpha is always 255; "#102030" gives red 16,
            // green 32, blue 48.
            return Color.FromArgb(255, r, g, b);
        }

        public static string GetRandomColorAsHexString()
        {
            return GetRandomColor().ToHexColorString();
        }

        public static Color GetRandomColor()
        {
            // The upper bound of Next is exclusive, so each channel ranges over 0 to 255.
            byte r = (byte)RandomGenerator.Next(0, 256);
            byte g = (byte)RandomGenerator.Next(0, 256);
            byte b = (byte)RandomGenerator.Next(0, 256);
            Color randomColor = Color.FromArgb(255, r, g, b);
            return randomColor;
        }

        public static Brush GetBrushFromHex(string color)
        {
            Brush brush;
            // Keyed by the exact string, so "#102030" and "102030" get separate but equal brushes.
            if (!Brushes.ContainsKey(color))
            {
                brush = new SolidColorBrush(GetColorFromHexString(color));
                Brushes.Add(color, brush);
            }
            else
            {
                brush = Brushes[color];
            }
            return brush;
        }

    }
}
