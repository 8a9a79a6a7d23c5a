using System;
using System.Data.Common;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;
using System.Xml.Schema;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Sealed reader over one layer's rows that can also insert, update and delete.
  /// </summary>
  public sealed class FeatureDataReader
  {
    public MobileService MobileService { get;}
    public MobileCache MobileCache { get;}
    /// <summary>
    /// Column positions have private setters, so only the reader assigns them and callers treat
    /// them as fixed.
    /// </summary>
    public int GeometryColumnIndex { get; private set; }
    public int DisplayColumnIndex { get; private set; }
    public int FidColumnIndex { get; private set; }
    public int SubtypeColumnIndex { get; private set; }
    public int GlobalIdColumnIndex { get; private set; }
    public FeatureLayer FeatureLayer { get; private set; }
    public int RecordsAffected { get;}
    /// <summary>
    /// IsClosed is set only inside the reader, so Close is the public way to change it.
    /// </summary>
    public bool IsClosed { get; private set; }
    public bool AllowNew { get;}
    public bool AllowModify { get;}
    /// <summary>
    /// StoredEditState and CachedEditSate are separate, so the stored state and the in-memory state
    /// can differ.
    /// </summary>
    public EditState StoredEditState { get;}
    /// <summary>
    /// The misspelled name is part of the public surface and must stay as written.
    /// </summary>
    public EditState CachedEditSate { get;}
    public int Depth { get;}
    public object this[string name] { get { return null; } }
    public object this[int ordinal] { get { return null; } }
    public int FieldCount { get;}
    /// <summary>
    /// Each typed setter takes a column ordinal, which should fall between zero and FieldCount
    /// minus one.
    /// </summary>
    public void SetString(int ordinal, string value) { }
    public void SetChar(int ordinal, char value) { }
    public void SetInt16(int ordinal, short value) { }
    public void Close() { }
    public void Delete() { }
    /// <summary>
    /// Insert takes a complete FeatureDataRecord rather than writing through the reader's own
    /// setters.
    /// </summary>
    public void Insert(FeatureDataRecord record) { }
    public void Update() { }
    /// <summary>
    /// Geometry has its own setter instead of going through the ordinal setters.
    /// </summary>
    public void SetGeometry(Geometry geometry) { }
    /// <summary>
    /// Dispose sits beside Close, so both ways of ending the reader are available to callers.
    /// </summary>
    public void Dispose() { }
    public void SetValue(int ordinal, object value) { }
    public void SetInt32(int ordinal, int value) { }
    public void SetByte(int ordinal, byte value) { }
    public void SetDecimal(int ordinal, decimal value) { }
    public void SetBlob(int ordinal, byte[] value) { }
    public void SetBitmap(int ordinal, Bitmap value) { }
    public void SetInt64(int ordinal, long value) { }
    public void SetDouble(int ordinal, double value) { }
    public void SetBoolean(int ordinal, bool value) { }
    public void SetGuid(int ordinal, Guid value) { }
    public void SetDateTime(int ordinal, DateTime value) { }
    public void SetFloat(int ordinal, float value) { }
  }
}
