/*
 * Code-behind for a part-type attribute editor: it shows a prompt in empty name text boxes, turns
 * Return key presses into the view model's add commands, and flags left-button releases on
 * buttons. The handlers reach the view model by casting DataContext to CatalogPartTypeViewModel,
 * and they do nothing when DataContext is any other type. The two focus handlers work as a pair:
 * losing focus fills an empty box with the prompt, and gaining focus clears it only while it still
 * holds exactly that prompt.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Xpf.Editors;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for PartTypeInFieldAttributesControl.xaml
    /// </summary>
    public partial class PartTypeInFieldAttributesControl
    {
        public PartTypeInFieldAttributesControl()
        {
            InitializeComponent();
        }

        private void OnInFieldAttributeNameLostFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                TextEdit textEdit = sender as TextEdit;
                // Only a fully empty box gets the prompt; a box holding spaces keeps its text.
                if (textEdit.Text == string.Empty)
                {
                    textEdit.Text = "Type a new name...";
                }
            }
        }

        private void OnInFieldAttributeNameGotFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                TextEdit textEdit = sender as TextEdit;
                // Comparing with the same literal used on lost focus means a name the user typed
                // is never wiped.
                if (textEdit.Text == "Type a new name...")
                {
                    textEdit.Text = string.Empty;
                }
            }
        }

        private void AddInFieldAttribute(object sender, KeyEventArgs e)
        {
            var viewModel = DataContext as CatalogPartTypeViewModel;
            // Any key other than Return is ignored, and CanExecute is checked first so a disabled
            // command is never run.
            if (viewModel != null && e.Key == Key.Return)
            {
                if (viewModel.AddInFieldAttributeCommand.CanExecute(null))
                {
                    viewModel.AddInFieldAttributeCommand.Execute(null);
                }
            }
        }

        private void SelectableKeyDown(object sender, KeyEventArgs e)
        {
            var viewModel = DataContext as CatalogPartTypeViewModel;
            if (viewModel != null)
            {
                if (e.Key == Key.Return)
                {
                    if (viewModel.AddSelectableAttributeCommand.CanExecute(null))
                    {
                        viewModel.AddSelectableAttributeCommand.Execute(null);
                    }           
                }
            }
        }

        private void Button_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            // Only a left-button release on a Button counts; other buttons and senders leave the
            // flag alone.
            if (sender is Button && DataContext is CatalogPartTypeViewModel && e.ChangedButton == MouseButton.Left)
            {
                var vm = (CatalogPartTypeViewModel) DataContext;
                vm.IsButtonClick = true;
            }
        }
    }
}
