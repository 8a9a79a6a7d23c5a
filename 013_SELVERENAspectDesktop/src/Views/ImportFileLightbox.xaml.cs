/*
 * Code-behind for a lightbox view implementing ILightboxView; its only behaviour keeps a log
 * TextBox scrolled to its newest text.
 */
#region

using System.Windows;
using System.Windows.Controls;

using SELVEREN.Aspect.Desktop.ViewModels;

using Ninject;

#endregion

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// Interaction logic for ImportFileLightbox.xaml
    /// </summary>
    public partial class ImportFileLightbox : ILightboxView
    {
        public ImportFileLightbox()
        {
            InitializeComponent();
        }

        private void OnLogChanged(object sender, TextChangedEventArgs e)
        {
            // The as-cast and null check make the handler do nothing when the sender is not a
            // TextBox.
            var c = sender as TextBox;

            if (c != null)
            {
                c.ScrollToEnd();
            }
        }     
    }
}
