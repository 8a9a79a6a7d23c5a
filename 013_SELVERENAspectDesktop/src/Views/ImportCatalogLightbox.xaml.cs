/*
 * Code-behind for the catalog import lightbox; it loads the XAML and exposes its DataContext
 * through ILightboxView.
 */
using System.Windows;
using System.Windows.Controls;


namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class ImportCatalogLightbox : UserControl, ILightboxView
    {
        public ImportCatalogLightbox()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Keeps the log box scrolled to its newest text each time the text changes.
        /// </summary>
        private void OnLogChanged(object sender, TextChangedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                textBox.ScrollToEnd();
            }
        }

        #region ILightBoxView Members

        object ILightboxView.DataContext
        {
            get { return DataContext; }
        }

        #endregion

    }
}
