/*
 * Code-behind for the Preferences page that loads its XAML and makes the measure-units combo box
 * the focused element in the page's focus scope.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace SELVEREN.Aspect.Desktop.Views
{
	public partial class PreferencesPage : Page
	{
    public PreferencesPage()
		{
			InitializeComponent();
      FocusManager.SetFocusedElement(this, MeasureUnitsComboBox);
    }
  }
}
