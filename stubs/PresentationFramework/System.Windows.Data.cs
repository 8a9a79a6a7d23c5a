// Stand-in of WPF (PresentationFramework, namespace System.Windows.Data) for test runs under Mono:
// the value converter interface, so that converters can be loaded and called without WPF.
using System.Globalization;

namespace System.Windows.Data
{
    public interface IValueConverter
    {
        object Convert(object value, Type targetType, object parameter, CultureInfo culture);

        object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture);
    }
}
