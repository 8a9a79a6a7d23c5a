/*
 * Ribbon group whose content is defined entirely in its markup; the constructor only loads that
 * markup through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using Microsoft.Windows.Controls.Ribbon;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for LayerEditToolsGroup.xaml
    /// </summary>
    public partial class LayerEditToolsGroup : RibbonGroup
    {
        public LayerEditToolsGroup()
        {
            this.InitializeComponent();
        }
    }
}
