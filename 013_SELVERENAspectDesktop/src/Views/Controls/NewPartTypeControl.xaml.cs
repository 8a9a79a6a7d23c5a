/*
 * Gives the part type name box placeholder behavior: focusing it clears the prompt text, and
 * leaving it empty puts the prompt back. Senders that are not a TextEdit are ignored.
 */
namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    using System.Windows;
    using System.Windows.Controls;
    using DevExpress.Xpf.Editors;

    public partial class NewPartTypeControl : UserControl
    {
        public NewPartTypeControl()
        {
            InitializeComponent();
        }

        private void OnPartTypeNameGotFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                var partTypeTextbox = sender as TextEdit;
                // Only the exact prompt is cleared, so a name the user typed is kept when the box
                // regains focus.
                if (partTypeTextbox.Text == "Type a new name...")
                {
                    partTypeTextbox.Text = string.Empty;
                }
            }
        }

        private void OnPartTypeNameLostFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextEdit)
            {
                var partTypeTextbox = sender as TextEdit;
                // Whitespace-only text is not empty, so it is kept rather than replaced by the
                // prompt.
                if (partTypeTextbox.Text == string.Empty)
                {
                    partTypeTextbox.Text = "Type a new name...";
                }
            }
        }
    }
}
