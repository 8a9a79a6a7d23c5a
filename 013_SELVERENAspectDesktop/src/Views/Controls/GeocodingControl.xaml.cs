/*
 * Code-behind for a ribbon group whose content is defined in its XAML; the constructor only loads
 * that markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for GeocodingControl.xaml
    /// </summary>
    public partial class GeocodingControl : Microsoft.Windows.Controls.Ribbon.RibbonGroup
    {
        public GeocodingControl()
        {
            this.InitializeComponent();
        }
    }
}
