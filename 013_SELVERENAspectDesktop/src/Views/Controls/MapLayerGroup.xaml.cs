/*
 * Code-behind for a ribbon map layer group; the constructor only loads the XAML layout.
 */
using System.Windows.Controls;
using Microsoft.Windows.Controls.Ribbon;

namespace SELVEREN.Aspect.Desktop.Views.Controls
{
    public partial class MapLayerGroup
    {
        #region Public Constructors

        public MapLayerGroup()
        {
            InitializeComponent();
        }

        #endregion Public Constructors
    }
}
