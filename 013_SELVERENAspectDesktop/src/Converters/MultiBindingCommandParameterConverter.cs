/*
 * Passes a multi-binding's values through unchanged, so a command parameter receives every bound
 * value as one object[] in binding order. Conversion back is not supported.
 */
using System;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Provider;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Automation.Peers;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class MultiBindingCommandParameterConverter : IMultiValueConverter
    {
        public object Convert(object[] values, System.Type targetType, object parameter, CultureInfo culture)
        {
            // The array WPF supplies is returned as it is, not copied.
            return values;
        }

        public object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }

    }

}
