using System.Collections.ObjectModel;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Overrides every mutation hook of Collection, so all adds, sets, removes and clears pass
  /// through here.
  /// </summary>
  public class DataSourceCollection : Collection<DataSource>
  {
    protected override void SetItem(int index, DataSource item) { }
    protected override void RemoveItem(int index) { }
    protected override void InsertItem(int index, DataSource item) { }
    protected override void ClearItems() { }
  }
}
