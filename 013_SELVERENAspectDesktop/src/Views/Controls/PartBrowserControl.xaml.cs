/*
 * Code-behind for a WPF user control. Its constructor only loads the XAML-defined content through
 * InitializeComponent, and no other logic lives here.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Bars;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for PartBrowserControl.xaml
    /// </summary>
    public partial class PartBrowserControl : UserControl
    {
        public PartBrowserControl()
        {
            InitializeComponent();
        }
    }
}
