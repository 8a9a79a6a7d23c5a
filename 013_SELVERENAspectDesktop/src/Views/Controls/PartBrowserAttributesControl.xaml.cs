/*
 * Code-behind for a user control whose content and bindings are defined entirely in its XAML.
 */
using System.Windows.Controls;

using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class PartBrowserAttributesControl : UserControl
    {
        public PartBrowserAttributesControl()
        {
            InitializeComponent();
        }
    }
}
