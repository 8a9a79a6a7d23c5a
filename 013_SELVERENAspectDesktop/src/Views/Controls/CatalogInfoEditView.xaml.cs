using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for CatalogInfoEditView.xaml
    /// </summary>
    public partial class CatalogInfoEditView
    {
        /// <summary>
        /// This view has no code-behind logic, only what is defined in its XAML.
        /// </summary>
        public CatalogInfoEditView()
        {
            InitializeComponent();
        }

    }
}
