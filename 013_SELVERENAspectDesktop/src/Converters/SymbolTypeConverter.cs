/*
 * Binding converter between SymbolType values and their names: Convert turns the three handled
 * members into strings and ConvertBack turns those exact strings back, while any other input, such
 * as an unhandled value, another string or null, is returned unchanged.
 */
using System;
using System.Globalization;
using System.Windows.Data;

using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class SymbolTypeConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is SymbolType)
            {
                SymbolType symbolType = (SymbolType)value;
                switch (symbolType)
                {
                    case SymbolType.Simple: return "Simple";
                    case SymbolType.Icon: return "Icon";
                    case SymbolType.Custom: return "Custom";
                }
            }

            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is string)
            {
                string stringValue = value as string;
                switch (stringValue)
                {
                    // Matching is exact and case-sensitive, so "icon" is returned as the string
                    // and not as SymbolType.Icon.
                    case "Simple": return SymbolType.Simple;
                    case "Icon": return SymbolType.Icon;
                    case "Custom": return SymbolType.Custom;
                    default: return value;
                }
            }

            return value;
        }
    }
}
