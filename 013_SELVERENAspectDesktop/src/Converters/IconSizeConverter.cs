/*
 * Turns IconSize values into the labels shown to users, and turns labels or pixel sizes back into
 * IconSize for two-way WPF bindings. ConvertBack accepts either the label strings that Convert
 * returns or an int pixel size. It falls back to Medium for any input it does not recognise.
 */
namespace SELVEREN.Aspect.Desktop.Converters
{
    using System;
    using System.Globalization;
    using System.Windows.Data;
    using Symbology;

    public class IconSizeConverter : IValueConverter
    {
        #region Interface Methods (2) 

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is IconSize)
            {
                var size = (IconSize)value;
                switch (size)
                {
                    case IconSize.Tiny:
                        return "Extra Small";
                    case IconSize.Small:
                        return "Small";
                    case IconSize.Medium:
                        return "Medium";
                    case IconSize.Large:
                        return "Large";
                    case IconSize.ExtraLarge:
                        return "Extra Large";
                    default:
                        return 16;
                }
            }

            return 16;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Pixel sizes 10, 16, 24 and 48 map to Tiny through Large. Any other int, such as 32,
            // leaves the switch, fails the string test below and ends as Medium.
            if (value is int)
            {
                var size = (int)value;
                switch (size)
                {
                    case 10:
                        return IconSize.Tiny;
                    case 16:
                        return IconSize.Small;
                    case 24:
                        return IconSize.Medium;
                    case 48:
                        return IconSize.Large;
                }
            }

            if (value is string)
            {
                var size = value as string;
                // Labels must match exactly, including case, so they must stay equal to the
                // strings Convert returns. "Medium" itself takes the default branch, as does any
                // unknown label.
                switch (size)
                {
                    case "Extra Small":
                        return IconSize.Tiny;
                    case "Small":
                        return IconSize.Small;
                    case "Large":
                        return IconSize.Large;
                    case "Extra Large":
                        return IconSize.ExtraLarge;
                    default:
                        return IconSize.Medium;
                }
            }

            return IconSize.Medium;
        }

        #endregion Interface Methods 

    }
}
