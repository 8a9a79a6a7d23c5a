// Stand-in for the ArcGIS API for WPF toolkit (ESRI.ArcGIS.Client.Toolkit): the scale line and the
// legend, bound to a map. Plain controls that draw nothing of their own.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace ESRI.ArcGIS.Client.Toolkit
{
    public class ScaleLine : Control
    {
        public static readonly DependencyProperty MapProperty =
            DependencyProperty.Register("Map", typeof(Map), typeof(ScaleLine), new PropertyMetadata(null));

        public Map Map
        {
            get { return (Map)GetValue(MapProperty); }
            set { SetValue(MapProperty, value); }
        }
    }

    public class Legend : Control
    {
        public static readonly DependencyProperty MapProperty =
            DependencyProperty.Register("Map", typeof(Map), typeof(Legend), new PropertyMetadata(null));

        public Map Map
        {
            get { return (Map)GetValue(MapProperty); }
            set { SetValue(MapProperty, value); }
        }

        public IEnumerable<string> LayerIDs { get; set; }
    }
}
