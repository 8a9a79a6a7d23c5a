using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views
{
	/// <summary>
	/// Interaction logic for LoadingPage.xaml
	/// </summary>
	public partial class LoadingPage : Page
	{
		public LoadingPage()
		{
			// Loads the XAML for this page.
			InitializeComponent();
		}
	}
}
