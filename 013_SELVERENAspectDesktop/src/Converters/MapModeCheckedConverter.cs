namespace SELVEREN.Aspect.Desktop.Converters
{
  using System;
  using System.Globalization;
  using System.Windows;
  using System.Windows.Data;

  using SELVEREN.Aspect.Desktop.ViewModels;

  /// <summary>
  /// Binds a toggle button's checked state to a MapMode: the button is checked when the bound mode
  /// equals the mode given as the converter parameter.
  /// </summary>
  public class MapModeCheckedConverter : IValueConverter
  {
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
      var mode = (MapMode) parameter;
      var viewMode = (MapMode) value;

      return viewMode == mode;
    }

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
    {
      var mode = (MapMode) parameter;
      bool check = (bool) value;

      // if the toggle-button is going to toggle from unckecked to checked, we'll fire off the checked event by assing the value we're going to toggle to
      if (!check)
      {
        return DependencyProperty.UnsetValue;
      }

      return mode;
    }
  }
}
