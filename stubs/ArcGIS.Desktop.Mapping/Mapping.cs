// Stand-in for the desktop GIS host SDK's mapping (ArcGIS.Desktop.Mapping): maps holding layers, the
// active map view, feature layers over the stand-in's feature classes (selection, renderer, labels),
// raster and graphics layers, layer factory, symbol and colour factories.
using System;
using System.Collections.Generic;
using System.Linq;
using ArcGIS.Core.CIM;
using ArcGIS.Core.Data;
using ArcGIS.Core.Geometry;
using ArcGIS.Desktop.Core;

namespace ArcGIS.Desktop.Mapping
{
    public enum MapMemberPosition { AutoArrange, AddToTop, AddToBottom, Index }
    public enum ConnectionStatus { Connected, Broken }
    public enum SimpleMarkerStyle { Circle, Square, Cross, X, Diamond, Triangle, Pushpin, Star, RoundedSquare, RoundedTriangle, Rod, Rectangle, RoundedRectangle, Hexagon, Stretched, Pentagon, Octagon }
    public enum SimpleLineStyle { Solid, Dash, Dot, DashDot, DashDotDot, Null }
    public enum SimpleFillStyle { Solid, Null, Horizontal, Vertical, ForwardDiagonal, BackwardDiagonal, Cross, DiagonalCross }
    public enum MapType { Map, Scene, BasicMap }
    public enum SelectionCombinationMethod { New, Add, Subtract, And, XOR }

    public abstract class MapMember
    {
        protected MapMember(string name) { Name = name; URI = "CIMPATH=" + Guid.NewGuid().ToString("N"); }
        public string Name { get; private set; }
        public string URI { get; }
        public Map Map { get; internal set; }
        public void SetName(string name) => Name = name;
        public override string ToString() => Name;
    }

    public interface ILayerContainer
    {
        IReadOnlyList<Layer> Layers { get; }
        IReadOnlyList<Layer> GetLayersAsFlattenedList();
        IReadOnlyList<Layer> FindLayers(string name, bool recursive = true);
    }

    public interface ILayerContainerEdit : ILayerContainer { }

    public abstract class Layer : MapMember
    {
        protected Layer(string name) : base(name) { }
        public bool IsVisible { get; private set; } = true;
        public void SetVisibility(bool visible) => IsVisible = visible;
        public double MinScale { get; private set; }
        public double MaxScale { get; private set; }
        public void SetMinScale(double s) => MinScale = s;
        public void SetMaxScale(double s) => MaxScale = s;
        public double Transparency { get; private set; }
        public void SetTransparency(double t) => Transparency = t;
        public object Parent { get; internal set; }
        public ConnectionStatus ConnectionStatus { get; internal set; } = ConnectionStatus.Connected;
        public virtual Envelope QueryExtent(bool includeSelected = false) => null;
        public virtual SpatialReference GetSpatialReference() => Map?.SpatialReference;
        public virtual void ReplaceDataSource(object dataConnection) { }
    }

    public class GroupLayer : Layer, ILayerContainerEdit
    {
        internal readonly List<Layer> Children = new List<Layer>();
        public GroupLayer(string name) : base(name) { }
        public IReadOnlyList<Layer> Layers => Children;
        public IReadOnlyList<Layer> GetLayersAsFlattenedList() => Children.SelectMany(l => new[] { l }.Concat(l is GroupLayer g ? g.GetLayersAsFlattenedList() : Enumerable.Empty<Layer>())).ToList();
        public IReadOnlyList<Layer> FindLayers(string name, bool recursive = true) => (recursive ? GetLayersAsFlattenedList() : Layers).Where(l => l.Name == name).ToList();
    }

    public class LabelClass
    {
        public LabelClass(string name) { Name = name; }
        public string Name { get; }
        public string Expression { get; set; }
        public bool Visibility { get; private set; }
        public void SetVisibility(bool visible) => Visibility = visible;
        public void SetExpression(string expression) => Expression = expression;
        public LabelExpressionEngine ExpressionEngine { get; private set; } = LabelExpressionEngine.Arcade;
        public void SetExpressionEngine(LabelExpressionEngine engine) => ExpressionEngine = engine;
    }

    public abstract class BasicFeatureLayer : Layer
    {
        protected readonly FeatureClass FeatureClass;
        private readonly HashSet<long> _selection = new HashSet<long>();
        private readonly List<LabelClass> _labelClasses = new List<LabelClass> { new LabelClass("Class 1") };

        protected BasicFeatureLayer(string name, FeatureClass featureClass) : base(name) { FeatureClass = featureClass; }

        public esriGeometryType ShapeType
        {
            get
            {
                switch (FeatureClass.GetDefinition().GetShapeType())
                {
                    case GeometryType.Point: return esriGeometryType.esriGeometryPoint;
                    case GeometryType.Multipoint: return esriGeometryType.esriGeometryMultipoint;
                    case GeometryType.Polyline: return esriGeometryType.esriGeometryPolyline;
                    case GeometryType.Polygon: return esriGeometryType.esriGeometryPolygon;
                    case GeometryType.Envelope: return esriGeometryType.esriGeometryEnvelope;
                    default: return esriGeometryType.esriGeometryNull;
                }
            }
        }

        public Table GetTable() => FeatureClass;
        public override SpatialReference GetSpatialReference() => FeatureClass.GetDefinition().GetSpatialReference();
        public bool IsEditable { get; private set; } = true;
        public void SetEditable(bool editable) => IsEditable = editable;
        public bool IsSelectable { get; private set; } = true;
        public void SetSelectable(bool selectable) => IsSelectable = selectable;
        public string DefinitionQuery { get; private set; } = "";
        public void SetDefinitionQuery(string query) => DefinitionQuery = query ?? "";
        public void RemoveAllDefinitionQueries() => DefinitionQuery = "";

        public long SelectionCount => _selection.Count(id => FeatureClass.Rows.Any(r => r.GetObjectID() == id));
        public Selection GetSelection() => new Selection(FeatureClass, FeatureClass.Rows.Select(r => r.GetObjectID()).Where(_selection.Contains));
        public Selection Select(QueryFilter filter = null, SelectionCombinationMethod method = SelectionCombinationMethod.New)
        {
            var ids = FeatureClass.Filter(filter).Select(r => r.GetObjectID()).ToList();
            if (method == SelectionCombinationMethod.New) _selection.Clear();
            if (method == SelectionCombinationMethod.Subtract) _selection.ExceptWith(ids); else _selection.UnionWith(ids);
            return GetSelection();
        }
        public void ClearSelection() => _selection.Clear();
        public RowCursor Search(QueryFilter filter = null) => FeatureClass.Search(filter);

        public bool IsLabelVisible { get; private set; }
        public void SetLabelVisibility(bool visible) => IsLabelVisible = visible;
        public IReadOnlyList<LabelClass> LabelClasses => _labelClasses;
        public IReadOnlyList<LabelClass> GetLabelClasses() => _labelClasses;

        public override Envelope QueryExtent(bool includeSelected = false) => FeatureClass.GetExtent();
    }

    public class FeatureLayer : BasicFeatureLayer
    {
        private CIMRenderer _renderer;
        public FeatureLayer(string name, FeatureClass featureClass) : base(name, featureClass)
        {
            _renderer = new CIMSimpleRenderer { Symbol = SymbolFactory.Instance.DefaultSymbolFor(featureClass.GetDefinition().GetShapeType()).MakeSymbolReference() };
        }
        public FeatureClass GetFeatureClass() => FeatureClass;
        public CIMRenderer GetRenderer() => _renderer;
        public void SetRenderer(CIMRenderer renderer) => _renderer = renderer;
        public bool CanSetRenderer(CIMRenderer renderer) => renderer != null;
    }

    public class StandaloneTable : MapMember
    {
        private readonly Table _table;
        public StandaloneTable(string name, Table table) : base(name) { _table = table; }
        public Table GetTable() => _table;
    }

    public class RasterLayer : Layer
    {
        private readonly ArcGIS.Core.Data.Raster.Raster _raster;
        private readonly Uri _path;
        public RasterLayer(string name, ArcGIS.Core.Data.Raster.Raster raster, Uri path = null) : base(name) { _raster = raster; _path = path; }
        /// <summary>The raster's file (the host's part gives it when it adds the layer).</summary>
        public Uri GetPath() => _path;
        public ArcGIS.Core.Data.Raster.Raster GetRaster() => _raster;
        public override SpatialReference GetSpatialReference() => _raster?.GetSpatialReference();
        public override Envelope QueryExtent(bool includeSelected = false) => _raster?.GetExtent();
    }

    public class GraphicElement
    {
        internal GraphicElement(CIMGraphic graphic) { Graphic = graphic; }
        public CIMGraphic Graphic { get; }
        public CIMGraphic GetGraphic() => Graphic;
        public string Name { get; set; }
    }

    public class GraphicsLayer : Layer
    {
        private readonly List<GraphicElement> _elements = new List<GraphicElement>();
        public GraphicsLayer(string name) : base(name) { }
        public IReadOnlyList<GraphicElement> GetElements() => _elements.ToList();
        public GraphicElement AddElement(CIMGraphic graphic) { var e = new GraphicElement(graphic); _elements.Add(e); return e; }
        public IReadOnlyList<GraphicElement> AddElements(IEnumerable<CIMGraphic> graphics) => graphics.Select(AddElement).ToList();
        /// <summary>A graphic of the geometry, with the symbol given or a default one for its kind.</summary>
        public GraphicElement AddElement(ArcGIS.Core.Geometry.Geometry geometry, CIMSymbol symbol = null, string elementName = null)
        {
            var reference = (symbol ?? SymbolFactory.Instance.DefaultSymbolFor(geometry.GeometryType)).MakeSymbolReference();
            CIMGraphic graphic = geometry is MapPoint p ? new CIMPointGraphic { Location = p, Symbol = reference }
                : geometry is Polyline l ? new CIMLineGraphic { Line = l, Symbol = reference }
                : (CIMGraphic)new CIMPolygonGraphic { Polygon = geometry as Polygon ?? PolygonBuilderEx.CreatePolygon(geometry.Extent), Symbol = reference };
            var e = AddElement(graphic); e.Name = elementName; return e;
        }
        /// <summary>A text graphic at the point.</summary>
        public GraphicElement AddElement(MapPoint location, string text, CIMTextSymbol textSymbol = null, string elementName = null)
        {
            var e = AddElement(new CIMTextGraphic { Shape = location, Text = text, Symbol = (textSymbol ?? SymbolFactory.Instance.ConstructTextSymbol(ColorFactory.Instance.BlackRGB, 10)).MakeSymbolReference() });
            e.Name = elementName; return e;
        }
        public void RemoveElements(IEnumerable<GraphicElement> elements) { foreach (var e in elements.ToList()) _elements.Remove(e); }
        public void RemoveElement(GraphicElement element) => _elements.Remove(element);
        public void ClearSelection() { }
    }

    public abstract class LayerCreationParams
    {
        public string Name { get; set; }
        public MapMemberPosition MapMemberPosition { get; set; } = MapMemberPosition.AutoArrange;
        public bool IsVisible { get; set; } = true;
    }

    public class GraphicsLayerCreationParams : LayerCreationParams { }

    public class FeatureLayerCreationParams : LayerCreationParams
    {
        public FeatureLayerCreationParams(FeatureClass featureClass) { FeatureClass = featureClass; }
        public FeatureClass FeatureClass { get; }
        public string DefinitionQuery { get; set; }
    }

    public class Map : ILayerContainerEdit
    {
        internal readonly List<Layer> LayerList = new List<Layer>();
        internal readonly List<StandaloneTable> Tables = new List<StandaloneTable>();

        public Map(string name, SpatialReference spatialReference) { Name = name; SpatialReference = spatialReference; URI = "CIMPATH=map/" + name + ".xml"; }
        public string Name { get; private set; }
        public string URI { get; }
        public SpatialReference SpatialReference { get; private set; }
        public MapType MapType => MapType.Map;
        public void SetName(string name) => Name = name;
        public void SetSpatialReference(SpatialReference sr) => SpatialReference = sr;

        public IReadOnlyList<Layer> Layers => LayerList.ToList();
        public IReadOnlyList<StandaloneTable> StandaloneTables => Tables.ToList();
        public IReadOnlyList<Layer> GetLayersAsFlattenedList() => LayerList.SelectMany(l => new[] { l }.Concat(l is GroupLayer g ? g.GetLayersAsFlattenedList() : Enumerable.Empty<Layer>())).ToList();
        public IReadOnlyList<StandaloneTable> GetStandaloneTablesAsFlattenedList() => Tables.ToList();
        public IReadOnlyList<Layer> FindLayers(string name, bool recursive = true) => (recursive ? GetLayersAsFlattenedList() : Layers).Where(l => l.Name == name).ToList();
        public Layer FindLayer(string uri, bool recursive = true) => GetLayersAsFlattenedList().FirstOrDefault(l => l.URI == uri);

        /// <summary>Host's part: puts a layer in the map at the given position (0 = top).</summary>
        public void AddLayer(Layer layer, int index = 0)
        {
            layer.Map = this;
            LayerList.Insert(Math.Max(0, Math.Min(index, LayerList.Count)), layer);
            MappingEvents.RaiseLayersAdded(new[] { layer });
        }
        public void AddStandaloneTable(StandaloneTable table) { table.Map = this; Tables.Add(table); }
        public void RemoveLayer(Layer layer) { RemoveLayers(new[] { layer }); }
        public void RemoveLayers(IEnumerable<Layer> layers)
        {
            var removed = layers.Where(l => LayerList.Remove(l)).ToList();
            if (removed.Count > 0) MappingEvents.RaiseLayersRemoved(removed);
        }
        public void RemoveStandaloneTable(StandaloneTable table) => Tables.Remove(table);
        public void MoveLayer(Layer layer, int index)
        {
            if (!LayerList.Remove(layer)) return;
            LayerList.Insert(Math.Max(0, Math.Min(index, LayerList.Count)), layer);
        }
        public void ClearSelection() { foreach (var l in GetLayersAsFlattenedList().OfType<BasicFeatureLayer>()) l.ClearSelection(); }
        public Envelope CalculateFullExtent()
        {
            var e = LayerList.Select(l => l.QueryExtent()).Where(x => x != null).ToList();
            return e.Count == 0 ? null : e.Aggregate((a, b) => a.Union(b));
        }
        public Geodatabase GetDefaultGeodatabase() => null;
        public CIMMap GetDefinition() => new CIMMap { Name = Name, URI = URI, Layers = LayerList.Select(l => l.URI).ToList() };
    }

    public class MapProjectItem : Item
    {
        private readonly Map _map;
        public MapProjectItem(Map map) : base(map.Name, map.URI, "Map") { _map = map; }
        public Map GetMap() => _map;
    }

    public class MapView
    {
        private Envelope _extent;
        private MapView(Map map) { Map = map; }
        public static MapView Active { get; private set; }
        public Map Map { get; }
        /// <summary>What the view shows: where it was zoomed to, else the map's full extent.</summary>
        public Envelope Extent { get => _extent ?? Map.CalculateFullExtent(); private set => _extent = value; }
        public double Camera => 0;
        public bool ZoomTo(Envelope extent) { Extent = extent; return true; }
        public void Redraw(bool clearCache) { }
        public IReadOnlyList<Layer> GetSelectedLayers() => new List<Layer>();

        /// <summary>Host's part: opens a view on this map and makes it the active one.</summary>
        public static MapView Open(Map map)
        {
            var previous = Active;
            Active = map == null ? null : new MapView(map);
            Events.ActiveMapViewChangedEvent.Raise(new Events.ActiveMapViewChangedEventArgs(Active, previous));
            return Active;
        }
    }

    public class MapFactory
    {
        public static MapFactory Instance { get; } = new MapFactory();
        public Map CreateMap(string name, MapType type = MapType.Map, object mapViewingMode = null, object basemap = null) => new Map(name, SpatialReferences.WebMercator);
    }

    public class LayerFactory
    {
        public static LayerFactory Instance { get; } = new LayerFactory();

        private static int Index(LayerCreationParams p, Map map)
            => p?.MapMemberPosition == MapMemberPosition.AddToBottom ? map.LayerList.Count : 0;

        public T CreateLayer<T>(LayerCreationParams parameters, ILayerContainerEdit container) where T : Layer
        {
            var map = container as Map ?? (container as Layer)?.Map;
            Layer layer;
            if (typeof(T) == typeof(GraphicsLayer)) layer = new GraphicsLayer(parameters.Name ?? "Graphics Layer");
            else if (parameters is FeatureLayerCreationParams fp) layer = new FeatureLayer(parameters.Name ?? fp.FeatureClass.GetName(), fp.FeatureClass);
            else throw new NotSupportedException("The host stand-in creates graphics and feature layers only.");
            if (!parameters.IsVisible) layer.SetVisibility(false);
            AddTo(container, map, layer, Index(parameters, map));
            return (T)layer;
        }

        public FeatureLayer CreateFeatureLayer(FeatureClass featureClass, ILayerContainerEdit container, int index = 0, string layerName = null)
        {
            var map = container as Map ?? (container as Layer)?.Map;
            var layer = new FeatureLayer(layerName ?? featureClass.GetName(), featureClass);
            AddTo(container, map, layer, index);
            return layer;
        }

        /// <summary>A layer on a feature class of a stand-in geodatabase, the uri being the geodatabase path and the class name.</summary>
        public Layer CreateLayer(Uri dataUri, ILayerContainerEdit container, int index = 0, string layerName = null)
        {
            var path = dataUri.IsAbsoluteUri ? dataUri.LocalPath : dataUri.OriginalString;
            var gdb = new Geodatabase(new FileGeodatabaseConnectionPath(new Uri(System.IO.Path.GetDirectoryName(path), UriKind.RelativeOrAbsolute)));
            return CreateFeatureLayer(gdb.OpenDataset<FeatureClass>(System.IO.Path.GetFileName(path)), container, index, layerName);
        }

        public GroupLayer CreateGroupLayer(ILayerContainerEdit container, int index, string name)
        {
            var map = container as Map ?? (container as Layer)?.Map;
            var layer = new GroupLayer(name);
            AddTo(container, map, layer, index);
            return layer;
        }

        private static void AddTo(ILayerContainerEdit container, Map map, Layer layer, int index)
        {
            if (container is GroupLayer g) { layer.Map = map; layer.Parent = g; g.Children.Insert(Math.Min(index, g.Children.Count), layer); }
            else { layer.Parent = map; map.AddLayer(layer, index); }
        }
    }

    public class ColorFactory
    {
        public static ColorFactory Instance { get; } = new ColorFactory();
        public CIMColor CreateRGBColor(double r, double g, double b, double alpha = 100) => new CIMRGBColor { R = (float)r, G = (float)g, B = (float)b, Alpha = alpha };
        public CIMColor CreateColor(System.Drawing.Color c) => CreateRGBColor(c.R, c.G, c.B, c.A * 100.0 / 255);
        public CIMColor CreateColor(System.Windows.Media.Color c) => CreateRGBColor(c.R, c.G, c.B, c.A * 100.0 / 255);
        public CIMColor RedRGB => CreateRGBColor(255, 0, 0);
        public CIMColor GreenRGB => CreateRGBColor(0, 255, 0);
        public CIMColor BlueRGB => CreateRGBColor(0, 0, 255);
        public CIMColor BlackRGB => CreateRGBColor(0, 0, 0);
        public CIMColor WhiteRGB => CreateRGBColor(255, 255, 255);
        public CIMColor GreyRGB => CreateRGBColor(130, 130, 130);
    }

    public class SymbolFactory
    {
        public static SymbolFactory Instance { get; } = new SymbolFactory();
        public CIMStroke ConstructStroke(CIMColor color, double width = 1, SimpleLineStyle style = SimpleLineStyle.Solid) => new CIMStroke { Color = color, Width = width };
        public CIMPointSymbol ConstructPointSymbol(CIMColor color, double size = 6, SimpleMarkerStyle style = SimpleMarkerStyle.Circle)
            => new CIMPointSymbol { SymbolLayers = new CIMSymbolLayer[] { new CIMMarker { Color = color, Size = size } } };
        public CIMLineSymbol ConstructLineSymbol(CIMColor color, double width = 1, SimpleLineStyle style = SimpleLineStyle.Solid)
            => new CIMLineSymbol { SymbolLayers = new CIMSymbolLayer[] { ConstructStroke(color, width, style) } };
        public CIMLineSymbol ConstructLineSymbol(CIMStroke stroke) => new CIMLineSymbol { SymbolLayers = new CIMSymbolLayer[] { stroke } };
        public CIMPolygonSymbol ConstructPolygonSymbol(CIMColor color, SimpleFillStyle fillStyle = SimpleFillStyle.Solid, CIMStroke outline = null)
            => new CIMPolygonSymbol { SymbolLayers = new CIMSymbolLayer[] { outline ?? ConstructStroke(BlackOutline), new CIMFill { Color = fillStyle == SimpleFillStyle.Null ? null : color } } };
        public CIMTextSymbol ConstructTextSymbol(CIMColor color, double size, string fontFamily = "Tahoma", string fontStyle = "Regular")
            => new CIMTextSymbol { Height = size, Symbol = ConstructPolygonSymbol(color) };
        private static CIMColor BlackOutline => ColorFactory.Instance.BlackRGB;
        internal CIMSymbol DefaultSymbolFor(GeometryType type)
            => type == GeometryType.Point || type == GeometryType.Multipoint ? ConstructPointSymbol(ColorFactory.Instance.GreyRGB)
             : type == GeometryType.Polyline ? (CIMSymbol)ConstructLineSymbol(ColorFactory.Instance.GreyRGB) : ConstructPolygonSymbol(ColorFactory.Instance.GreyRGB);
    }

    public static class SymbolExtensionMethods
    {
        /// <summary>Colour of the symbol's first coloured layer (fill before stroke for polygons).</summary>
        public static CIMColor GetColor(this CIMSymbol symbol)
        {
            if (symbol is CIMTextSymbol t) return t.Symbol?.GetColor();
            var layers = (symbol as CIMMultiLayerSymbol)?.SymbolLayers ?? new CIMSymbolLayer[0];
            return layers.OfType<CIMFill>().Select(f => f.Color).Concat(layers.OfType<CIMMarker>().Select(m => m.Color))
                         .Concat(layers.OfType<CIMStroke>().Select(s => s.Color)).FirstOrDefault(c => c != null);
        }

        public static void SetColor(this CIMSymbol symbol, CIMColor color)
        {
            if (symbol is CIMTextSymbol t) { t.Symbol?.SetColor(color); return; }
            foreach (var l in (symbol as CIMMultiLayerSymbol)?.SymbolLayers ?? new CIMSymbolLayer[0])
            {
                if (l is CIMFill f && f.Color != null) f.Color = color;
                else if (l is CIMMarker m) m.Color = color;
                else if (l is CIMStroke s && !(symbol is CIMPolygonSymbol)) s.Color = color;
            }
        }
    }

    internal static class MappingEvents
    {
        public static void RaiseLayersAdded(IEnumerable<Layer> layers) => Events.LayersAddedEvent.Raise(new Events.LayerEventsArgs(layers));
        public static void RaiseLayersRemoved(IEnumerable<Layer> layers) => Events.LayersRemovedEvent.Raise(new Events.LayerEventsArgs(layers));
    }
}

namespace ArcGIS.Desktop.Mapping.Events
{
    public class ActiveMapViewChangedEventArgs : EventArgs
    {
        public ActiveMapViewChangedEventArgs(MapView incoming, MapView outgoing) { IncomingView = incoming; OutgoingView = outgoing; }
        public MapView IncomingView { get; }
        public MapView OutgoingView { get; }
    }

    public class LayerEventsArgs : EventArgs
    {
        public LayerEventsArgs(IEnumerable<Layer> layers) { Layers = layers.ToList(); }
        public IReadOnlyList<Layer> Layers { get; }
    }

    public class SubscriptionToken { internal SubscriptionToken(Delegate d) { Delegate = d; } internal Delegate Delegate { get; } }

    public abstract class HostEvent<TArgs> where TArgs : EventArgs
    {
        private static readonly List<Action<TArgs>> Handlers = new List<Action<TArgs>>();
        public static SubscriptionToken Subscribe(Action<TArgs> action, bool keepSubscriberAlive = false) { lock (Handlers) Handlers.Add(action); return new SubscriptionToken(action); }
        public static void Unsubscribe(Action<TArgs> action) { lock (Handlers) Handlers.Remove(action); }
        public static void Unsubscribe(SubscriptionToken token) { lock (Handlers) Handlers.Remove((Action<TArgs>)token.Delegate); }
        internal static void Raise(TArgs args) { Action<TArgs>[] h; lock (Handlers) h = Handlers.ToArray(); foreach (var a in h) a(args); }
    }

    public sealed class ActiveMapViewChangedEvent : HostEvent<ActiveMapViewChangedEventArgs> { }
    public sealed class LayersAddedEvent : HostEvent<LayerEventsArgs> { }
    public sealed class LayersRemovedEvent : HostEvent<LayerEventsArgs> { }
}

namespace ArcGIS.Desktop.Internal.Mapping { internal static class InternalMapping { } }
namespace ArcGIS.Desktop.Layouts { internal static class LayoutsNamespace { } }
