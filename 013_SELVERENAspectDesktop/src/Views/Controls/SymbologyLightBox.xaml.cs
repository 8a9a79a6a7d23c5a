/*
 * Code-behind for a symbology lightbox control; the constructor only loads the XAML, and all
 * content comes from markup and bindings.
 */
using System.Windows;
using System.Windows.Controls;

using ESRI.ArcGIS.Client.Symbols;

using SELVEREN.Aspect.Symbology;
using SELVEREN.Aspect.Desktop.Converters;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    /// <summary>
    /// Interaction logic for SymbologyLightBox.xaml
    /// </summary>
    public partial class SymbologyLightBox : UserControl
    {
        public SymbologyLightBox()
        {
            InitializeComponent();
        }
    }
}
