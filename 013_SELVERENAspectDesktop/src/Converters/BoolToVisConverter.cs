/*
 * Maps a binding value to WPF visibility: whatever System.Convert.ToBoolean reads as true gives
 * Visible, and anything false, including null, gives Collapsed. Converting back always throws
 * NotSupportedException.
 */
using System;
using System.Windows;
using System.Windows.Data;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class BoolToVisConverter : IValueConverter
    {
        object IValueConverter.Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool val = System.Convert.ToBoolean(value);
            if (val)
                return Visibility.Visible;
            return Visibility.Collapsed;
        }

        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
