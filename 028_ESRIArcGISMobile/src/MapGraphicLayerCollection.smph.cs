using System.Collections.ObjectModel;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Sealed collection that also supports lookup by layer name and reports changes through
  /// ListChanged.
  /// </summary>
  public sealed class MapGraphicLayerCollection : Collection<MapGraphicLayer>
  {
    /// <summary>
    /// The name indexer sits beside the int indexer from the base collection.
    /// </summary>
    public MapGraphicLayer this[string name] { get { return null; } }
    public event ListChangedEventHandler ListChanged { add { } remove { } }
    /// <summary>
    /// All four mutation hooks are overridden so each change goes through this collection.
    /// </summary>
    protected override void InsertItem(int index, MapGraphicLayer layer) { }
    protected override void SetItem(int index, MapGraphicLayer layer) { }
    protected override void RemoveItem(int index) { }
    protected override void ClearItems() { }
  }
}
