/*
 * Page with no behaviour beyond loading its XAML-defined content on construction.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace SELVEREN.Aspect.Desktop.Views
{
    public partial class UpdatePage : Page
    {
        public UpdatePage()
        {
            InitializeComponent();
        }
    }
}
