using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views
{
    /// <summary>
    /// The main menu: one button for each area of the application (MenuViewModel's commands).
    /// </summary>
    public partial class MenuPage : Page
    {
        public MenuPage()
        {
            InitializeComponent();
        }
    }
}
