/*
 * Links an enum property to checkbox-style booleans. Convert is true when the value equals the
 * converter parameter. ConvertBack returns the parameter when checked and Binding.DoNothing when
 * unchecked, leaving the source unchanged.
 */
using System;
using System.Windows.Data;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class EnumToBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            object retval = value.Equals(parameter);

            return retval;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            object retval = value.Equals(false)
                                   ? Binding.DoNothing
                                   : parameter;

            return retval;
        }
    }
}
