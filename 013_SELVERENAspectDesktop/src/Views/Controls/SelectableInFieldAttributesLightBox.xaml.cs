/*
 * Code-behind for a lightbox that collects new selectable attribute values. The input box shows
 * placeholder text whenever it is left empty and unfocused. Pressing Enter runs the add command of
 * the data context when that command allows it.
 */
namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    using System.Windows;
    using System.Windows.Input;

    using SELVEREN.Aspect.Desktop.ViewModels;

    using DevExpress.Xpf.Editors;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for SelectableInFieldAttributesLightBox.xaml
    /// </summary>
    public partial class SelectableInFieldAttributesLightBox : UserControl
    {
        public SelectableInFieldAttributesLightBox()
        {
            this.InitializeComponent();
        }

        private void OnNewAttributeValueLostFocus(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                TextEdit t = sender as TextEdit;
                if (string.IsNullOrEmpty(t.Text))
                {
                    // The placeholder must match the string in the got-focus handler exactly, or
                    // it would not be cleared when the box gains focus.
                    t.Text = "Type a new selectable value...";
                }
            }
        }

        private void OnNewAttributeValueGotFocus(System.Object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                TextEdit t = sender as TextEdit;
                // Only the exact placeholder is cleared; any text that differs from it, even
                // slightly, is left as typed.
                if (t.Text == "Type a new selectable value...")
                {
                    t.Text = string.Empty;
                }
            }
        }

        private void ValueTextBox_KeyDown(object sender, KeyEventArgs e)
        {
           // If the data context is not a CatalogPartTypeViewModel, key presses are ignored. The
           // command runs with a null parameter and only after CanExecute(null) agrees, so Enter
           // does nothing while adding is disabled.
           var myContext =  this.DataContext as CatalogPartTypeViewModel;
           if(myContext != null && (e.Key == Key.Enter && myContext.AddSelectableAttributeValueCommand.CanExecute(null)))
           {
               myContext.AddSelectableAttributeValueCommand.Execute(null);
           }
        }
    }
}
