/*
 * Ribbon group whose content is declared in its paired XAML markup.
 */
using Microsoft.Windows.Controls.Ribbon;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class MapNavigationGroup : RibbonGroup
    {
        public MapNavigationGroup()
        {
            // Without this call, the XAML-declared content is never built.
            InitializeComponent();
        }
    }
}
