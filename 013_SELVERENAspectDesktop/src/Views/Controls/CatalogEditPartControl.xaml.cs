/*
 * Code-behind for a user control whose constructor only loads its XAML-defined content.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

using SELVEREN.Aspect.Desktop.ViewModels;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class CatalogEditPartControl : UserControl
    {
        public CatalogEditPartControl()
        {
            InitializeComponent();
        }
    }
}
