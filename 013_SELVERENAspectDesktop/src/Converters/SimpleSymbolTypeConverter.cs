/*
 * Converts simple symbol types to the labels "Circle" and "Square" for WPF bindings, and converts
 * them back. Both directions fall back to Square, so any unknown or non-matching input, including
 * null, ends up as the square symbol.
 */
namespace SELVEREN.Aspect.Desktop.Converters
{
    using System;
    using System.Windows.Data;
    using SELVEREN.Aspect.Symbology;

    [ValueConversion(typeof(SimpleSymbolType), typeof(String))]
    public class SimpleSymbolTypeConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is SimpleSymbolType)
            {
                SimpleSymbolType val = (SimpleSymbolType)value;
                // Only Circle maps to "Circle"; every other enum member is shown as "Square".
                switch (val)
                {
                    case SimpleSymbolType.Circle:
                        return "Circle";
                    case SimpleSymbolType.Square:
                        return "Square";
                    default:
                        return "Square";
                }
            }

            return "Square";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is String)
            {
                String val = value as String;

                // Comparison is exact and case-sensitive, so "circle" converts to Square.
                switch (val)
                {
                    case "Square":
                        return SimpleSymbolType.Square;
                    case "Circle":
                        return SimpleSymbolType.Circle;
                    default:
                        return SimpleSymbolType.Square;
                }
            }

            return SimpleSymbolType.Square;
        }
    }
}
