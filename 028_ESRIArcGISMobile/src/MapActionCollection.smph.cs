using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Every mutation hook is overridden, so all edits to the action list pass through here.
  /// </summary>
  public class MapActionCollection : Collection<MapActions.MapAction>
  {
    protected override void ClearItems() { }
    protected override void InsertItem(int index, MapActions.MapAction item) { }
    protected override void SetItem(int index, MapActions.MapAction item) { }
    protected override void RemoveItem(int index) { }
  }
}
