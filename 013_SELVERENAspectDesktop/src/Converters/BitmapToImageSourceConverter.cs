using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Data;

namespace SELVEREN.Aspect.Desktop.Converters
{
    /// <summary>
    /// Shows a drawing image (a part type's icon, a layer's legend symbol) in a WPF image; null
    /// shows nothing.
    /// </summary>
    public class BitmapToImageSourceConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var image = value as Image;
            if (image == null)
            {
                return null;
            }

            using (var bitmap = new Bitmap(image))
            {
                return bitmap.ToBitmapSource();
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
