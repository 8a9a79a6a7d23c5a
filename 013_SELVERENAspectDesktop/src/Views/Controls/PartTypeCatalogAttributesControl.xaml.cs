/*
 * Code-behind for editing catalog attributes. It swaps a placeholder text in and out on focus,
 * runs AddCatalogAttributeCommand when Enter is pressed, and sets IsButtonClick on a left-button
 * release over a Button. It handles two data context types: CatalogPartTypeViewModel is checked
 * first, then CatalogPartTypesViewModel. Any other DataContext is ignored.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DevExpress.Xpf.Editors;
using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for PartTypeCatalogAttributesControl.xaml
    /// </summary>
    public partial class PartTypeCatalogAttributesControl : UserControl
    {
        public PartTypeCatalogAttributesControl()
        {
            InitializeComponent();
        }
       
        /// <summary>
        /// The placeholder comes back only when the text is exactly empty, so whitespace is kept as
        /// entered.
        /// </summary>
        private void OnNewAttributeNameLostFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                TextEdit theTextEdit = sender as TextEdit;
                if (theTextEdit.Text == string.Empty)
                    theTextEdit.Text = "Type a new name...";
            }
        }

        /// <summary>
        /// This string must match the one set on lost focus. Typed text equal to it is also
        /// cleared.
        /// </summary>
        private void OnNewAttributeNameGotFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                TextEdit theTextEdit = sender as TextEdit;
                if (theTextEdit.Text == "Type a new name...")
                    theTextEdit.Text = string.Empty;
            }
        }

        /// <summary>
        /// CanExecute is checked before Execute, so Enter does nothing while the command is
        /// disabled.
        /// </summary>
        private void TextEditKeyDown(object sender, KeyEventArgs e)
        {
            if (DataContext != null)
            {
                if (e.Key == Key.Return)
                {
                    if (DataContext is CatalogPartTypeViewModel)
                    {
                        CatalogPartTypeViewModel vm = DataContext as CatalogPartTypeViewModel;
                        if (vm.AddCatalogAttributeCommand.CanExecute(null))
                            vm.AddCatalogAttributeCommand.Execute(null);
                    }
                    else if (DataContext is CatalogPartTypesViewModel)
                    {
                        CatalogPartTypesViewModel vm = DataContext as CatalogPartTypesViewModel;
                        if (vm.AddCatalogAttributeCommand.CanExecute(null))
                            vm.AddCatalogAttributeCommand.Execute(null);
                    }
                }
            }
            
        }

        /// <summary>
        /// A Preview event tunnels, so this runs before the button's own mouse-up handling. Only
        /// the left button sets the flag, and this code never resets it.
        /// </summary>
        private void Button_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            if(sender is Button)
            {
                if (DataContext != null)
                {
                    if (e.ChangedButton == MouseButton.Left)
                    {
                        if (DataContext is CatalogPartTypeViewModel)
                        {
                            CatalogPartTypeViewModel vm = (CatalogPartTypeViewModel)DataContext;
                            vm.IsButtonClick = true;
                        }
                        else if (DataContext is CatalogPartTypesViewModel)
                        {
                            CatalogPartTypesViewModel vm = (CatalogPartTypesViewModel)DataContext;
                            vm.IsButtonClick = true;
                        }

                    }   
                }
              
            }
        }

        
        
    }
}
