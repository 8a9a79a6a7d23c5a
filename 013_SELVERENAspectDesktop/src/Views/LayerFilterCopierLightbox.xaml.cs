/*
 * Hosts the filter copier's XAML; the explicit ILightboxView member exposes DataContext so
 * LightboxFactory can find its view model.
 */
namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class LayerFilterCopierLightbox : System.Windows.Controls.UserControl, ILightboxView
    {
        public LayerFilterCopierLightbox()
        {
            this.InitializeComponent();
        }

        object ILightboxView.DataContext { get { return this.DataContext; } }
    }
}
