/*
 * Turns a nullable bool into a checked state by comparing it with a "True" or "False" converter
 * parameter. A control is checked when the value equals its parameter.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace SELVEREN.Aspect.Desktop.Converters
{
    [ValueConversion(typeof (bool?), typeof (bool))]
    public class RadioConverter : IValueConverter
    {
        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The parameter must parse as a boolean, ignoring case. Anything else throws, and so
            // does a null parameter.
            var bParam = bool.Parse(parameter.ToString());

            if (value == null)
            {
                return false;
            }

            // Returns true when the two are equal. For example, value false with parameter "False"
            // gives true.
            return !((bool) value ^ bParam);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var bParam = bool.Parse(parameter.ToString());
            var bValue = (bool) value;
            // Checking a control (true) whose parameter is "False" writes back false.
            bool equal = !(bValue ^ bParam);
            return equal;
        }
        #endregion

    }
}
