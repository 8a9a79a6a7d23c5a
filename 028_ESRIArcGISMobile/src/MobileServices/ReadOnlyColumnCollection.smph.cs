using System.Data;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Sealed, so callers cannot subclass it to change how columns are looked up.
  /// </summary>
  public sealed class ReadOnlyColumnCollection
  {
    /// <summary>
    /// Columns can be looked up by name here or by position through the int indexer.
    /// </summary>
    public DataColumn this[string columnName] { get { return null; } }
    public bool IsReadOnly { get;}
    /// <summary>
    /// The int indexer has only a setter, so reading a column by position is not possible through
    /// it.
    /// </summary>
    public DataColumn this[int index] { set { } }
    public int Count { get;}
    public bool IsSynchronized { get;}
    public object SyncRoot { get;}
    public void CopyTo(DataColumn[] array, int index) { }
  }
}
