// Stand-in for the coordinate-system picker add-in's dialog: a plain modal window; the spatial
// reference chosen is in SpatialReference (none when the dialog is closed without a choice).
using System.Windows;
using ArcGIS.Core.Geometry;

namespace CoordinateSystemAddin.UI
{
    public class CoordSysDialog : Window
    {
        public SpatialReference SpatialReference { get; set; }
    }
}
