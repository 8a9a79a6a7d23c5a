/*
 * Write side of a feature record: typed setters store a value into column i, while SetValue and
 * SetValues take untyped objects for one column or several at once.
 */
using ESRI.ArcGIS.Mobile.Geometries;
using System;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// A data record for edit features.
  /// </summary>
  public interface IFeatureDataRecordEdit
  {
    void SetBlob(int i, byte[] buffer);
    void SetBoolean(int i, bool value);
    void SetByte(int i, byte value);
    void SetChar(int i, char value);
    void SetDateTime(int i, DateTime value);
    void SetDecimal(int i, decimal value);
    void SetDouble(int i, double value);
    void SetFloat(int i, float value);
    /// <summary>
    /// Takes no column index, unlike every other setter here.
    /// </summary>
    void SetGeometry(Geometry geometry);
    void SetGuid(int i, Guid guid);
    void SetInt16(int i, Int16 value);
    void SetInt32(int i, int value);
    void SetInt64(int i, Int64 value);
    void SetString(int i, string value);
    void SetValue(int i, object value);
    int SetValues(object[] values);
  }
}
