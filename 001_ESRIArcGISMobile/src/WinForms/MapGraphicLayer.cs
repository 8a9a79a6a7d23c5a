using System;
using System.Collections.Generic;
using System.ComponentModel;

using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
  /// <summary>
  /// A <see cref="MapGraphicLayer"/> object allows the user to create a group of in memory <see cref="MapGraphic"/> objects
  /// and display them within a <see cref="MobileCacheMapLayer"/>'s list of <see cref="MobileCacheMapLayerDefinition"/> objects.
  /// </summary>
  public class MapGraphicLayer : IDisposable, INotifyPropertyChanged
  {
    private string _layerName;
    private Map _map;

    /// <summary>
    /// Occurs when the graphics list within a <see cref="MapGraphicLayer"/> changes.
    /// </summary>
    /// <remarks>
    /// Subscribe to this event to refresh Windows.Forms.Map object after the
    /// underlying collection of <see cref="MapGraphic"/> objects changes.
    /// </remarks>
    public event EventHandler<DataChangedEventArgs> DataChanged;

    private bool _visible = true;
    /// <summary>
    /// Constructs a new instance of the MapGraphicLayer class.
    /// </summary>
    public MapGraphicLayer(string layerName)
    {
      LayerName = layerName;
      // The handler reads Graphics, which is assigned just after subscribing. No list event can
      // fire in between.
      BindingList<MapGraphic> graphics = new BindingList<MapGraphic>();
      // List changes drive both default symbol assignment and the DataChanged event.
      graphics.ListChanged += OnGraphicsListChanged;
      // Default symbols exist before any graphic can be added.
      Graphics = graphics;

      // setup default symbols
      ResetDefaultSymbols();
    }

    /// <summary>
    /// Event subscriber for the Graphics collection's ListChanged event.
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    protected virtual void OnGraphicsListChanged(object sender, ListChangedEventArgs e)
    {
      // get a reference to the new item and its geometry
      MapGraphic newGraphic = null;
      Geometry newGeometry = null;

      // NewIndex is -1 for resets. After a delete it points at the removed position, which may now
      // hold another item or equal Count, so it is bounds-checked.
      if (e.NewIndex >= 0 && e.NewIndex < Graphics.Count)
      {
        newGraphic = (MapGraphic)Graphics[e.NewIndex];
        newGeometry = newGraphic.Geometry;
      }

      // if a new item was added and doesn't have a symbol,
      // assign it one of the layer's default symbols
      if (e.ListChangedType == ListChangedType.ItemAdded &&
         newGeometry != null && newGraphic.Symbol == null)
      {
        switch (newGeometry.GeometryType)
        {
          case GeometryType.Point:
          case GeometryType.Multipoint:
            newGraphic.Symbol = DefaultPointSymbol;
            break;
          case GeometryType.Polyline:
            newGraphic.Symbol = DefaultPolylineSymbol;
            break;
          case GeometryType.Polygon:
          case GeometryType.Envelope:
            newGraphic.Symbol = DefaultPolygonSymbol;
            break;
        }
      }

      // DataChanged is raised only when attached to a map. It reports the whole current map
      // extent, not the extent of the changed graphic.
      if (Map == null) return;
      OnDataChanged(Map.Extent);
    }

    private void OnDataChanged(Envelope extent)
    {
      if (DataChanged == null) return;
      DataChanged(this, new DataChangedEventArgs(extent));
    }

    protected void OnDataChanged(DataChangedEventArgs args)
    {
      if (DataChanged == null) return;
      DataChanged(this, args);
    }

    public event PropertyChangedEventHandler PropertyChanged;
    protected void OnPropertyChanged(string propertyName)
    {
      if (PropertyChanged == null) return;
      PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
    }

    /// <summary>
    /// Specifies the name of the MapGraphicLayer object.
    /// </summary>
    public string LayerName
    {
      get { return _layerName; }
      // Notifies even when the value is unchanged.
      set { _layerName = value; OnPropertyChanged("LayerName"); }
    }

    /// <summary>
    /// Specifies a default <see cref="Symbol"/> for the layer.
    /// </summary>
    public Symbol DefaultSymbol { get; set; }

    /// <summary>
    /// Event method used to notify subclasses when the map has changed.
    /// </summary>
    /// <remarks>
    /// When this is called <see cref="Map"/> is still the old Map.
    /// Keep this in mind if overriding.
    /// </remarks>
    /// <param name="map">A Mobile Map object that will be assigned to the layer after this method is called.</param>
    protected virtual void OnMapChanging(Map map) { }

    /// <summary>
    /// The Map this MapGraphicLayer is within.
    /// </summary>
    public Map Map
    {
      get { return _map; }
      // OnMapChanging runs before the assignment, so overrides still see the old Map.
      internal set
      {
        OnMapChanging(value);
        _map = value;
      }
    }
    public virtual bool Visible
    {
      get { return _visible; }
      // Notifies even when the value is unchanged.
      set { _visible = value; OnPropertyChanged("Visible"); }
    }

    /// <summary>
    /// Specifies the default <see cref="Symbol"/> assigned to point and multipoint
    /// graphics that are added to the layer without a <see cref="Symbol"/>.
    /// </summary>
    public CompositeSymbol DefaultPointSymbol { get; private set; }

    /// <summary>
    /// Specifies the default <see cref="Symbol"/> assigned to polyline
    /// graphics that are added to the layer without a <see cref="Symbol"/>.
    /// </summary>
    public CompositeSymbol DefaultPolylineSymbol { get; private set; }

    /// <summary>
    /// Specifies the default <see cref="Symbol"/> assigned to polygon and envelope
    /// graphics that are added to the layer without a <see cref="Symbol"/>.
    /// </summary>
    public CompositeSymbol DefaultPolygonSymbol { get; private set; }

    /// <summary>
    /// Clears and refills the existing composites instead of replacing them, so graphics that
    /// already hold a default symbol keep the same instance. Every graphic given a default shares
    /// these instances.
    /// </summary>
    private void ResetDefaultSymbols()
    {
      if (DefaultPointSymbol == null)
      {
        DefaultPointSymbol = new CompositeSymbol();
      }
      DefaultPointSymbol.Symbols.Clear();
      SimpleMarkerSymbol symbol = new SimpleMarkerSymbol(System.Drawing.Color.Cyan, 1,
                                       System.Drawing.Color.Cyan, 6,
                                       SimpleMarkerStyle.Circle);
      DefaultPointSymbol.Symbols.Add(symbol);

      if (DefaultPolylineSymbol == null)
      {
        DefaultPolylineSymbol = new CompositeSymbol();
      }
      DefaultPolylineSymbol.Symbols.Clear();
      LineSymbol line = new LineSymbol(System.Drawing.Color.Cyan, 1.0f);
      DefaultPolylineSymbol.Symbols.Add(line);

      if (DefaultPolygonSymbol == null)
      {
        DefaultPolygonSymbol = new CompositeSymbol();
      }
      DefaultPolygonSymbol.Symbols.Clear();
      FillSymbol polygon = new FillSymbol(ESRI.ArcGIS.Mobile.FeatureCaching.Symbol.CreateColorWithTransparency(System.Drawing.Color.Cyan, 50));
      DefaultPolygonSymbol.Symbols.Add(polygon);
      // The same LineSymbol object is in both the polyline and the polygon composites.
      DefaultPolygonSymbol.Symbols.Add(line);
    }

    /// <summary>
    /// Specifies a list of <see cref="MapGraphic"/> objects.
    /// </summary>
    public IList<MapGraphic> Graphics { get; private set; }

    /// <summary>
    /// Draws the content of this object in the Map's copy surface.
    /// </summary>
    /// <remarks>
    /// This method should not be called by the user of the <see cref="MapGraphicLayer"/> object.
    /// </remarks>
    /// <param name="mapSurface">Implements drawing methods so that content can be drawn when this object gets asked to draw in the Map.</param>
    protected internal virtual void Draw(MapSurface mapSurface)
    {
      // Graphics are drawn in list order.
      foreach (MapGraphic g in Graphics)
      {
        g.Draw(mapSurface);
      }
    }

    /// <summary>
    /// Redraw the map graphics layer on top of the map.
    /// </summary>
    public void Refresh()
    {
      if (Map == null) return;
      // Does nothing when no map is attached.
      OnDataChanged(Map.Extent);
    }

    public override string ToString()
    {
      return LayerName;
    }

    /// <summary>
    /// Releases any resources allocated by this object.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      // Only the default symbols are disposed. The graphics in the list are not.
      if (!disposing) return;

      // explicitly dispose of all the default symbols
      if (DefaultPointSymbol != null) { DefaultPointSymbol.Dispose(); }
      // Set to null after disposal so a second Dispose skips them.
      DefaultPointSymbol = null;

      if (DefaultPolylineSymbol != null) { DefaultPolylineSymbol.Dispose(); }
      DefaultPolylineSymbol = null;

      if (DefaultPolygonSymbol != null) { DefaultPolygonSymbol.Dispose(); }
      DefaultPolygonSymbol = null;
    }

    /// <summary>
    /// Method to implement IDisposable to release all resources allocated by the object.
    /// </summary>
    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }
  }
}
