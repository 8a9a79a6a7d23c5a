/*
 * Converts attribute data types to the labels a WPF binding shows, and converts those labels back.
 * For example, Float becomes "Decimal" and "Decimal" becomes Float again. Values it does not
 * recognize pass through unchanged in both directions.
 */
namespace SELVEREN.Aspect.Desktop.Converters
{
    using System;
    using System.Windows.Data;
    using SELVEREN.Aspect.Features.Attributes;

    [ValueConversion(typeof(AttributeDataType), typeof(String))]
    public class DataTagDataTypeConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is AttributeDataType)
            {
                AttributeDataType val = (AttributeDataType)value;
                // Only four enum members are mapped; any other member falls out of the switch and
                // is returned as the enum value itself rather than as a string.
                switch (val)
                {
                    case AttributeDataType.String:
                        return "Text";
                    case AttributeDataType.Integer:
                        return "Number";
                    case AttributeDataType.Float:
                        return "Decimal";
                    case AttributeDataType.DateTime:
                        return "Date";
                }
            }

            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is String)
            {
                String val = value as String;

                // Matching is exact and case-sensitive, so "decimal" or " Decimal" is not mapped
                // and comes back as the original string.
                switch (val)
                {
                    case "Text":
                        return AttributeDataType.String;
                    case "Number":
                        return AttributeDataType.Integer;
                    case "Decimal":
                        return AttributeDataType.Float;
                    case "Date":
                        return AttributeDataType.DateTime;
                }
            }

            return value;
        }
    }
}
