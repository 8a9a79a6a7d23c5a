/*
 * Code-behind that builds the page from its XAML when constructed.
 */
namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class ActivationPage
    {
        public ActivationPage()
        {
            this.InitializeComponent();
        }
    }
}
