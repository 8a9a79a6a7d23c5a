// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client.Symbols): the symbols a graphic is
// drawn with. Plain: each symbol holds the brushes, sizes and template it is given.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ESRI.ArcGIS.Client.Symbols
{
    public abstract class Symbol
    {
        public ControlTemplate ControlTemplate { get; set; }
    }

    public class FillSymbol : Symbol
    {
        public Brush Fill { get; set; }

        public Brush BorderBrush { get; set; }

        public double BorderThickness { get; set; }
    }

    public class SimpleFillSymbol : FillSymbol
    {
    }

    public class LineSymbol : Symbol
    {
        public Brush Color { get; set; }

        public double Width { get; set; } = 1.0;
    }

    public class SimpleLineSymbol : LineSymbol
    {
        public enum LineStyle
        {
            Solid,
            Dash,
            DashDot,
            DashDotDot,
            Dot,
            Null,
        }

        public LineStyle Style { get; set; }
    }

    public class MarkerSymbol : Symbol
    {
        public double OffsetX { get; set; }

        public double OffsetY { get; set; }
    }

    public class SimpleMarkerSymbol : MarkerSymbol
    {
        public enum SimpleMarkerStyle
        {
            Circle,
            Square,
            Cross,
            Diamond,
            Triangle,
        }

        public Brush Color { get; set; }

        public double Size { get; set; } = 10.0;

        public SimpleMarkerStyle Style { get; set; }
    }

    public class PictureMarkerSymbol : MarkerSymbol
    {
        public ImageSource Source { get; set; }

        public double Width { get; set; }

        public double Height { get; set; }
    }

    public class TextSymbol : MarkerSymbol
    {
        public string Text { get; set; }

        public double FontSize { get; set; } = 11.0;

        public FontFamily FontFamily { get; set; }

        public Brush Foreground { get; set; }
    }
}
