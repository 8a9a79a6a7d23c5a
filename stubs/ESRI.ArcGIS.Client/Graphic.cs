// Stand-in for ESRI.ArcGIS.Client.Graphic (WPF map API): a geometry with attributes.
using System.Collections.Generic;

namespace ESRI.ArcGIS.Client
{
    public class Graphic
    {
        public Graphic()
        {
            Attributes = new Dictionary<string, object>();
        }

        public ESRI.ArcGIS.Client.Geometry.Geometry Geometry { get; set; }

        public IDictionary<string, object> Attributes { get; private set; }
    }
}
