/*
 * Code-behind for a WPF user control whose constructor only builds its XAML content through
 * InitializeComponent.
 */
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for PartCatalogAttributesEditorControl.xaml
    /// </summary>
    public partial class PartCatalogAttributesEditorControl : UserControl
    {
        public PartCatalogAttributesEditorControl()
        {
            InitializeComponent();
        }
    }
}
