using System;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile.WinForms
{
  /// <summary>
  /// The graphic layers of a map, drawn on top of its map layers in collection order. Adding a
  /// layer joins it to the map; a change in a layer's data redraws the graphic layers there.
  /// </summary>
  public sealed class MapGraphicLayerCollection : Collection<MapGraphicLayer>
  {
    private readonly Map _map;

    internal MapGraphicLayerCollection(Map map)
    {
      _map = map;
    }

    public event ListChangedEventHandler ListChanged;

    /// <summary>
    /// The first layer whose name matches without regard to case; null when none does.
    /// </summary>
    public MapGraphicLayer this[string name]
    {
      get
      {
        foreach (MapGraphicLayer layer in this)
        {
          if (string.Compare(layer.LayerName, name, true, System.Globalization.CultureInfo.InvariantCulture) == 0)
          {
            return layer;
          }
        }
        return null;
      }
    }

    /// <summary>
    /// The first layer of exactly the type (not a derived type); null when none is.
    /// </summary>
    public MapGraphicLayer GetFirstLayerOfType(Type type)
    {
      foreach (MapGraphicLayer layer in this)
      {
        if (layer.GetType() == type)
        {
          return layer;
        }
      }
      return null;
    }

    private void AttachLayer(MapGraphicLayer layer)
    {
      layer.PropertyChanged += LayerPropertyChanged;
      layer.DataChanged += LayerDataChanged;
      layer.Map = _map;
    }

    private void ReleaseLayer(MapGraphicLayer layer)
    {
      layer.PropertyChanged -= LayerPropertyChanged;
      layer.DataChanged -= LayerDataChanged;
      layer.Map = null;
    }

    private void LayerDataChanged(object sender, DataChangedEventArgs e)
    {
      _map.OnMapGraphicLayerDataChanged(sender, e);
    }

    private void LayerPropertyChanged(object sender, PropertyChangedEventArgs e)
    {
      int index = IndexOf(sender as MapGraphicLayer);
      if (index >= 0)
      {
        OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, index));
      }
    }

    private void OnListChanged(ListChangedEventArgs e)
    {
      ListChangedEventHandler handler = ListChanged;
      if (handler != null)
      {
        handler(this, e);
      }
    }

    protected override void InsertItem(int index, MapGraphicLayer item)
    {
      if (item == null)
      {
        throw new ArgumentNullException("item");
      }
      AttachLayer(item);
      base.InsertItem(index, item);
      OnListChanged(new ListChangedEventArgs(ListChangedType.ItemAdded, index));
    }

    protected override void SetItem(int index, MapGraphicLayer item)
    {
      if (item == null)
      {
        throw new ArgumentNullException("item");
      }
      if (item == this[index])
      {
        return;
      }
      AttachLayer(item);
      ReleaseLayer(this[index]);
      base.SetItem(index, item);
      OnListChanged(new ListChangedEventArgs(ListChangedType.ItemChanged, index));
    }

    protected override void RemoveItem(int index)
    {
      ReleaseLayer(this[index]);
      base.RemoveItem(index);
      OnListChanged(new ListChangedEventArgs(ListChangedType.ItemDeleted, index));
    }

    protected override void ClearItems()
    {
      foreach (MapGraphicLayer layer in this)
      {
        ReleaseLayer(layer);
      }
      base.ClearItems();
      OnListChanged(new ListChangedEventArgs(ListChangedType.Reset, -1));
    }
  }
}
