/*
 * Code-behind for a project info editor that focuses the name box on load and saves on Ctrl+Enter.
 */
using System.Windows;
using System.Windows.Input;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for ProjectInfoEditView.xaml
    /// </summary>
    public partial class ProjectInfoEditView
    {
        public ProjectInfoEditView()
        {
            this.InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            projectNameTextBox.Focus();
        }

        private void UserControl_KeyUp(object sender, KeyEventArgs e)
        {
            // HasFlag also matches when Shift or Alt is held along with Control. The save command
            // runs with a null parameter and without a CanExecute check.
            if (e.KeyboardDevice.Modifiers.HasFlag(ModifierKeys.Control) && e.Key == Key.Return)
            {
                SaveButton.Command.Execute(null);
            }
        }
    }
}
