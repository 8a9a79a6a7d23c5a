/*
 * Owns a pointer to a native map and forwards coordinate conversions to native calls. ToMap turns
 * screen points, rectangles and distances into map units, and ToClient turns map coordinates,
 * envelopes and distances into client pixels. Releasing frees the native map and then lets the
 * base zero the field, after which IsInvalid is true. The implicit conversions let the handle
 * stand where an IntPtr is expected and wrap a raw pointer as an owning handle.
 */
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.Geometries;
using MapNativeMethods = ESRI.ArcGIS.Mobile.NativeMethods;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
  /// <summary>
  /// Handle of the native map that a map control draws through.
  /// </summary>
  internal class NativeMapHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(NativeMapHandle criticalHandle)
    {
      // A null handle converts to IntPtr.Zero, the value the base treats as invalid.
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator NativeMapHandle(IntPtr handle)
    {
      return new NativeMapHandle(handle);
    }

    internal NativeMapHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal NativeMapHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      // The native release has to come before the base call, which zeroes the field passed here.
      NativeMethods.Map_Release(this.handle);
      return base.ReleaseHandle();
    }

    #region Conversions between screen and map

    internal Envelope GetExtent()
    {
      return MapNativeMethods.Map_GetCurrentExtent(handle);
    }

    internal Coordinate ToMap(Point screenPoint)
    {
      return MapNativeMethods.Map_ConvertPointToMap(handle, screenPoint);
    }

    internal Envelope ToMap(Rectangle screenExtent)
    {
      return MapNativeMethods.Map_ConvertRectToMap(handle, screenExtent);
    }

    internal double ToMap(int screenDistance)
    {
      return MapNativeMethods.Map_ConvertDistanceToMap(handle, screenDistance);
    }

    internal Point ToClient(double x, double y)
    {
      return MapNativeMethods.Map_ConvertPointToScreen(handle, x, y);
    }

    internal Rectangle ToClient(Envelope extent)
    {
      return MapNativeMethods.Map_ConvertRectToScreen(handle, extent);
    }

    internal int ToClient(double mapDistance)
    {
      return MapNativeMethods.Map_ConvertDistanceToScreen(handle, mapDistance);
    }

    #endregion
  }
}
