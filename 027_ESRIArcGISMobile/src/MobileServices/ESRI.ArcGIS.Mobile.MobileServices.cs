/*
 * Declares the feature cache record contracts. IFeatureDataRecord reads a record's geometry, FID,
 * global id, subtype and blobs, and reports which column index holds each of those special fields.
 * IFeatureDataRecordEdit writes typed values by column index, or a whole row through SetValues.
 * The file also declares a raster renderer and a completion delegate.
 */
using System;
using System.ComponentModel;

using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// This has the same signature as the System.ComponentModel handler but is a separate delegate
    /// type, so the two cannot be assigned to each other.
    /// </summary>
    public delegate void AsyncCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

    public sealed class RasterRenderer : Renderer
    {
        public RasterRenderer() { }
    }

    #region Feature Cache

    public interface IFeatureDataRecord
    {
        int DisplayColumnIndex { get; }
        FeatureLayer FeatureLayer { get; }
        int FidColumnIndex { get; }
        int GeometryColumnIndex { get; }
        int GlobalIdColumnIndex { get; }
        EditState StoredEditState { get; }
        int SubtypeColumnIndex { get; }
        byte[] GetBlob(int columnIndex);
        int GetFid();
        Geometry GetGeometry();
        GlobalId GetGlobalId();
        int GetSubtypeCode();
    }

    public interface IFeatureDataRecordEdit
    {
        void SetBlob(int columnIndex, byte[] buffer);
        void SetBoolean(int columnIndex, bool value);
        void SetByte(int columnIndex, byte value);
        void SetChar(int columnIndex, char value);
        void SetDateTime(int columnIndex, DateTime value);
        void SetDecimal(int columnIndex, decimal value);
        void SetDouble(int columnIndex, double value);
        void SetFloat(int columnIndex, float value);
        void SetGeometry(Geometry geometry);
        void SetGuid(int columnIndex, Guid value);
        void SetInt16(int columnIndex, short value);
        void SetInt32(int columnIndex, int value);
        void SetInt64(int columnIndex, long value);
        void SetString(int columnIndex, string value);
        void SetValue(int columnIndex, object value);
        int SetValues(object[] values);
    }

    #endregion
}
