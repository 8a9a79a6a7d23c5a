/*
 * User control whose constructor only loads the content defined in its XAML.
 */
namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class PartTypeSymbologySelectorControl : System.Windows.Controls.UserControl
    {
        public PartTypeSymbologySelectorControl()
        {
            this.InitializeComponent();
        }
    }
}
