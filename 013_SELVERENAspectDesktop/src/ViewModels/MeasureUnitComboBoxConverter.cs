/*
 * Converts between MeasureUnit values and the "Feet"/"Meters" strings of a combo box. Both
 * directions fall back to feet for any unknown or non-matching input, including null.
 */
using System;
using System.Windows.Data;
using System.Globalization;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class MeasureUnitComboBoxConverter : IValueConverter
    {
        #region IValueConverter Members

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // A null value or one of another type fails this check and yields "Feet".
            if (value is MeasureUnit)
            {
                switch (((MeasureUnit)value))
                {
                    case MeasureUnit.Foot: return "Feet";
                    case MeasureUnit.Meter: return "Meters";
                    default: return "Feet";
                }
            }
            else
            {
                return "Feet";
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is string)
            {
                // Matching is exact and case-sensitive, so "feet" or "Meter" map to Foot through
                // the default branch.
                switch ((string)value)
                {
                    case "Feet": return MeasureUnit.Foot;
                    case "Meters": return MeasureUnit.Meter;
                    default: return MeasureUnit.Foot;
                }
            }
            else
            {
                return MeasureUnit.Foot;
            }
        }
        #endregion
    }
}
