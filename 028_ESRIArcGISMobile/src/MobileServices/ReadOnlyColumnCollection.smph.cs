using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// The columns of a feature layer, readable by index or by name (names compare without regard
  /// to case); the list cannot be changed through it.
  /// </summary>
  public sealed class ReadOnlyColumnCollection : ReadOnlyCollection<DataColumn>
  {
    internal ReadOnlyColumnCollection(IList<DataColumn> columns)
      : base(columns)
    {
    }

    /// <summary>
    /// Null when no column has the name.
    /// </summary>
    public DataColumn this[string columnName]
    {
      get
      {
        int index = IndexOf(columnName);
        return index < 0 ? null : this[index];
      }
    }

    public bool IsReadOnly
    {
      get { return true; }
    }

    public bool IsSynchronized
    {
      get { return false; }
    }

    public object SyncRoot
    {
      get { return ((System.Collections.ICollection)this).SyncRoot; }
    }

    public bool Contains(string columnName)
    {
      return IndexOf(columnName) >= 0;
    }

    public int IndexOf(string columnName)
    {
      for (int i = 0; i < Count; i++)
      {
        if (string.Equals(this[i].ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
        {
          return i;
        }
      }
      return -1;
    }
  }
}
