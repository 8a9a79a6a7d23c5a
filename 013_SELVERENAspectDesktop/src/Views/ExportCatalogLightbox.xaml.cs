/*
 * Code-behind for the catalog export lightbox; it keeps the log text box scrolled to its newest
 * line.
 */
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for ExportCatalogLightbox.xaml
    /// </summary>
    public partial class ExportCatalogLightbox : ILightboxView
    {
        public ExportCatalogLightbox()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Scrolls to the end after each text change.
        /// </summary>
        private void OnLogChanged(object sender, TextChangedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
                textBox.ScrollToEnd();
        }
    }
}
