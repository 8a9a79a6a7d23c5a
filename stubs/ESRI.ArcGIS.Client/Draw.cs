// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client): the draw surface that turns mouse
// input on a map into a geometry. Plain: it holds its mode and symbols; a finished shape is handed
// on through DrawComplete.
using System;
using ESRI.ArcGIS.Client.Symbols;

namespace ESRI.ArcGIS.Client
{
    public enum DrawMode
    {
        None,
        Point,
        Polyline,
        Polygon,
        Rectangle,
        Freehand,
        LineSegment,
        Circle,
        Ellipse,
    }

    public class DrawEventArgs : EventArgs
    {
        public DrawEventArgs(Geometry.Geometry geometry)
        {
            Geometry = geometry;
        }

        public Geometry.Geometry Geometry { get; private set; }
    }

    public class Draw
    {
        public Draw()
        {
        }

        public Draw(Map map)
        {
            Map = map;
        }

        public event EventHandler<DrawEventArgs> DrawBegin;
        public event EventHandler<DrawEventArgs> DrawComplete;

        public Map Map { get; set; }

        public DrawMode DrawMode { get; set; }

        public bool IsEnabled { get; set; }

        public FillSymbol FillSymbol { get; set; }

        public LineSymbol LineSymbol { get; set; }

        /// <summary>Ends the shape being drawn: raises DrawComplete with it when drawing is on.</summary>
        public void CompleteDraw(Geometry.Geometry geometry)
        {
            if (!IsEnabled)
            {
                return;
            }

            var begin = DrawBegin;
            if (begin != null)
            {
                begin(this, new DrawEventArgs(null));
            }

            var handler = DrawComplete;
            if (handler != null)
            {
                handler(this, new DrawEventArgs(geometry));
            }
        }
    }
}
