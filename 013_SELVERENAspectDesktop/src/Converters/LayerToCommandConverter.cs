/*
 * Converts a bound value into a command for a ribbon control. Convert returns a new RelayCommand
 * only when the value is a SpatialFeatureLayer (aliased ArcLayer), and null for anything else.
 * Conversion works one way only.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using System.Windows.Controls.Ribbon;

using ArcLayer = SELVEREN.Aspect.Desktop.ArcGIS.SpatialFeatureLayer;

using Ninject;
using GalaSoft.MvvmLight.Command;
using SELVEREN.Aspect.Desktop.ArcGIS;
using SELVEREN.Aspect.Desktop.ViewModels;
using SELVEREN.Aspect.Desktop.Views;

namespace SELVEREN.Aspect.Desktop.Converters
{
    public class LayerToCommandConverter : IValueConverter
    {
        public object Convert(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            ArcLayer arcLayer = value as ArcLayer;

            if (arcLayer != null)
            {
                // A fresh command is built on every conversion, and it is disabled while its
                // parameter is null.
                return new RelayCommand<object>(ShowFilterLightbox, CanShowFilterLightbox);
            }
            return null;
        }

        private bool CanShowFilterLightbox(object layer)
        {
            if(layer == null){ return false;}
            return true;
        }

        private void ShowFilterLightbox(object parameters)
        {
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            throw new System.NotImplementedException();
        }

    }
}
