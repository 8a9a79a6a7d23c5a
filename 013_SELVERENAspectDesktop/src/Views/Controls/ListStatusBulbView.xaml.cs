using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
	/// <summary>
	/// Interaction logic for ListStatusBulbView.xaml
	/// </summary>
	public partial class ListStatusBulbView : UserControl
	{

		public ListStatusBulbView()
		{
			// Loads the XAML for this control.
			InitializeComponent();
		}
	}
}
