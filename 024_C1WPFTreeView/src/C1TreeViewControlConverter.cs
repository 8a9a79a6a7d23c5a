using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;

namespace C1.WPF.TreeView
{
    /// <summary>
    /// Converts the left padding of the parent control into an indented left thickness.
    /// </summary>
    internal class NestedPaddingConverter : IValueConverter
    {
        internal Control Parent { get; set; }

        public object Convert(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // The bound value is ignored and only Parent is read, so Parent must be set before the
            // first conversion. A parent padding of 10 gives a left thickness of 25.
            return new Thickness(Parent.Padding.Left + 15, 0, 0, 0);
        }

        // no need to convert back
        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // Hands the input back unchanged, so a two-way binding writes back the thickness it
            // received.
            return value;
        }
    }

    /// <summary>
    /// Converts the left margin of the parent panel into an indented left thickness.
    /// </summary>
    internal class NestedMarginConverter : IValueConverter
    {
        internal Panel Parent { get; set; }

        public object Convert(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // Same rule as the padding converter, but reads Parent.Margin. A parent margin of 0
            // gives a left thickness of 15.
            return new Thickness(Parent.Margin.Left + 15, 0, 0, 0);
        }

        //no need to convert back
        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            return value;
        }
    }
}
