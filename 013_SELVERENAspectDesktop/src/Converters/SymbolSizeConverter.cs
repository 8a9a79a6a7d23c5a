/*
 * Turns an IconSize into the value its ParseIconSize extension returns, and maps the int pixel
 * sizes 10, 16, 24 and 48 back to Tiny, Small, Medium and Large. A value of any other type
 * converts to 16, and any other int converts back to Medium.
 */
namespace SELVEREN.Aspect.Desktop.Converters
{
    using System;
    using System.Globalization;
    using System.Windows.Data;
    using Symbology;
    using ViewModels;

    public class SymbolSizeConverter : IValueConverter
    {
        #region Interface Methods (2) 

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is IconSize)
            {
                return ((IconSize)value).ParseIconSize();
            }

            return 16;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value is int)
            {
                var size = (int)value;
                // ExtraLarge has no int here, so ConvertBack cannot produce it.
                switch (size)
                {
                    case 10:
                        return IconSize.Tiny;
                    case 16:
                        return IconSize.Small;
                    case 24:
                        return IconSize.Medium;
                    case 48:
                        return IconSize.Large;
                }
            }

            return IconSize.Medium;
        }

        #endregion Interface Methods 
    }
}
