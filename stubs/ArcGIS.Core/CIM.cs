// Stand-in for the desktop GIS host SDK's cartographic information model (ArcGIS.Core.CIM): symbols,
// colours, renderers and graphics as plain objects holding what is set on them.
using System.Collections.Generic;
using ArcGIS.Core.Geometry;

namespace ArcGIS.Core.CIM
{
    public enum esriGeometryType { esriGeometryNull = 0, esriGeometryPoint = 1, esriGeometryMultipoint = 2, esriGeometryPolyline = 3, esriGeometryPolygon = 4, esriGeometryEnvelope = 5, esriGeometryAny = 7, esriGeometryMultiPatch = 9, esriGeometryBag = 17 }

    public abstract class CIMObject { }

    public abstract class CIMDataConnection : CIMObject { }

    /// <summary>A web service's address.</summary>
    public class CIMInternetServerConnection : CIMObject
    {
        public string URL { get; set; }
    }

    /// <summary>The layers of a WMS service that a layer draws.</summary>
    public class CIMWMSServiceConnection : CIMDataConnection
    {
        public CIMInternetServerConnection ServerConnection { get; set; }
        public string[] LayerNames { get; set; }
        public string Version { get; set; }
    }

    public abstract class CIMColor : CIMObject
    {
        public double Alpha { get; set; } = 100;
        public double[] Values { get; set; } = new double[0];
    }

    public class CIMRGBColor : CIMColor
    {
        public float R { get; set; }
        public float G { get; set; }
        public float B { get; set; }
    }

    public abstract class CIMSymbolLayer : CIMObject { public bool Enable { get; set; } = true; }
    public class CIMStroke : CIMSymbolLayer { public CIMColor Color { get; set; } public double Width { get; set; } }
    public class CIMFill : CIMSymbolLayer { public CIMColor Color { get; set; } }
    public class CIMMarker : CIMSymbolLayer { public CIMColor Color { get; set; } public double Size { get; set; } }

    public abstract class CIMSymbol : CIMObject
    {
        /// <summary>
        /// This is an instance method of CIMSymbol in this stub, while in the host SDK
        /// MakeSymbolReference is an extension method from the desktop mapping library; call sites
        /// read the same either way.
        /// </summary>
        public CIMSymbolReference MakeSymbolReference() => new CIMSymbolReference { Symbol = this };
    }

    public abstract class CIMMultiLayerSymbol : CIMSymbol
    {
        public CIMSymbolLayer[] SymbolLayers { get; set; } = new CIMSymbolLayer[0];
    }

    public class CIMPointSymbol : CIMMultiLayerSymbol { }
    public class CIMLineSymbol : CIMMultiLayerSymbol { }
    public class CIMPolygonSymbol : CIMMultiLayerSymbol { }
    public class CIMTextSymbol : CIMSymbol { public double Height { get; set; } public CIMPolygonSymbol Symbol { get; set; } public double OffsetX { get; set; } public double OffsetY { get; set; } }

    public class CIMSymbolReference : CIMObject
    {
        public CIMSymbol Symbol { get; set; }
    }

    public abstract class CIMRenderer : CIMObject { }

    public class CIMSimpleRenderer : CIMRenderer
    {
        public CIMSymbolReference Symbol { get; set; }
        public string Label { get; set; }
    }

    public class CIMUniqueValue : CIMObject { public string[] FieldValues { get; set; } = new string[0]; }

    public class CIMUniqueValueClass : CIMObject
    {
        public string Label { get; set; }
        public CIMSymbolReference Symbol { get; set; }
        public CIMUniqueValue[] Values { get; set; } = new CIMUniqueValue[0];
        public bool Visible { get; set; } = true;
    }

    public class CIMUniqueValueGroup : CIMObject
    {
        public string Heading { get; set; }
        public CIMUniqueValueClass[] Classes { get; set; } = new CIMUniqueValueClass[0];
    }

    public class CIMUniqueValueRenderer : CIMRenderer
    {
        public string[] Fields { get; set; } = new string[0];
        public CIMUniqueValueGroup[] Groups { get; set; } = new CIMUniqueValueGroup[0];
        public CIMSymbolReference DefaultSymbol { get; set; }
        public string DefaultLabel { get; set; }
        public bool UseDefaultSymbol { get; set; }
    }

    public abstract class CIMGraphic : CIMObject
    {
        public CIMSymbolReference Symbol { get; set; }
        public int Transparency { get; set; }
        public IDictionary<string, object> Attributes { get; set; }
    }

    public class CIMPointGraphic : CIMGraphic { public MapPoint Location { get; set; } }
    public class CIMLineGraphic : CIMGraphic { public Polyline Line { get; set; } }
    public class CIMPolygonGraphic : CIMGraphic { public Polygon Polygon { get; set; } }
    public class CIMTextGraphic : CIMGraphic { public string Text { get; set; } public Geometry.Geometry Shape { get; set; } }

    public enum LabelExpressionEngine { VBScript, JScript, Python, Arcade }

    public class CIMLabelClass : CIMObject
    {
        public string Name { get; set; }
        public string Expression { get; set; }
        public bool Visibility { get; set; }
        public CIMSymbolReference TextSymbol { get; set; }
    }

    public abstract class CIMDefinition : CIMObject { public string Name { get; set; } public string URI { get; set; } }
    public class CIMMap : CIMDefinition { public List<string> Layers { get; set; } = new List<string>(); }
}

namespace ArcGIS.Core.Internal.CIM { internal static class InternalCim { } }
namespace ArcGIS.Core.Internal.Geometry { internal static class InternalGeometry { } }
