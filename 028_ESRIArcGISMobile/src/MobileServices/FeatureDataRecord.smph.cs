using System;
using System.Data.Common;
using System.Xml.Schema;
using ESRI.ArcGIS.Mobile.Geometries;


namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Sealed record holding one feature's values before it is inserted through a reader.
  /// </summary>
  public sealed class FeatureDataRecord
  {
    public int GeometryColumnIndex { get;}
    public int DisplayColumnIndex { get;}
    public int FidColumnIndex { get;}
    public int SubtypeColumnIndex { get;}
    public int GlobalIdColumnIndex { get;}
    public int FieldCount { get;}
    /// <summary>
    /// Only the stored edit state is exposed here, with no cached state as on the reader.
    /// </summary>
    public EditState StoredEditState { get;}
    public object this[string name] { get { return null; } }
    public object this[int ordinal] { get { return null; } }
    /// <summary>
    /// Updated has an internal setter, so callers can read it but only the library can set it.
    /// </summary>
    public bool Updated { get; internal set; }
    public FeatureLayer FeatureLayer { get;}
    public void SetGeometry(Geometry geometry) { }
    public void SetBlob(int ordinal, byte[] value) { }
    public void SetBoolean(int ordinal, bool value) { }
    public void SetByte(int ordinal, byte value) { }
    public void SetChar(int ordinal, char value) { }
    public void SetDateTime(int ordinal, DateTime value) { }
    public void SetDecimal(int ordinal, decimal value) { }
    public void SetDouble(int ordinal, double value) { }
    public void SetFloat(int ordinal, float value) { }
    public void SetGuid(int ordinal, Guid value) { }
    public void SetInt16(int ordinal, Int16 value) { }
    public void SetInt32(int ordinal, Int32 value) { }
    public void SetInt64(int ordinal, Int64 value) { }
    /// <summary>
    /// SetNull is the way to store a null; there is no null overload of the typed setters for value
    /// types.
    /// </summary>
    public void SetNull(int ordinal) { }
    public void SetString(int ordinal, string value) { }
    /// <summary>
    /// SetValue takes an object, so type checks that the typed setters get from their signatures do
    /// not apply here.
    /// </summary>
    public void SetValue(int ordinal, object value) { }
  }
}
