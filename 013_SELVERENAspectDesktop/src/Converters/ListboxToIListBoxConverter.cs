using System;
using System.Windows.Controls;
using System.Windows.Data;

namespace SELVEREN.Aspect.Desktop.Converters
{
    /// <summary>
    /// Binding converter that converts a ListBox or DependencyObject into an IListBox object.
    /// </summary>
    public class ListboxToIListBoxConverter : IValueConverter
    {
        /// <summary>
        /// Converts a <see cref="System.Windows.Controls.Control"/> type ListBox into a ListBoxWrapper.
        /// </summary>
        /// <param name="value">Value to be acted upon for conversion.</param>
        /// <param name="targetType">Target object type.</param>
        /// <param name="parameter">Additional data required for conversion.</param>
        /// <param name="culture">Cultural information passed for more specific conversion.</param>
        /// <returns></returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any value that is not a ListBox, null included, passes through unchanged.
            var listbox = value as ListBox;

            // A new wrapper is made on every conversion. Each wrapper forwards calls straight to
            // the same ListBox, so separate wrappers stay consistent.
            return listbox != null ? new ListBoxWrapper(listbox) : value;
        }

        /// <summary>
        /// Currently not implemented, throws <see cref="NotImplementedException"/>.
        /// </summary>
        /// <param name="value">Value to be acted upon for conversion.</param>
        /// <param name="targetType">Target object type.</param>
        /// <param name="parameter">Additional data required for conversion.</param>
        /// <param name="culture">Cultural information passed for more specific conversion.</param>
        /// <returns></returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // One-way only; a TwoWay binding through this converter throws on write-back.
            throw new NotImplementedException();
        }
    }
}
