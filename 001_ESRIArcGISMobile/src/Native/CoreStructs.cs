/*
 * Holds a pixel rectangle laid out sequentially for marshalling to the native core and converts it
 * to and from System.Drawing rectangles. The file also defines a typed handle for the native map.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.Native
{
  /// <summary>
  /// A rectangle in device pixels as the native core passes it: minimum and maximum corners.
  /// </summary>
  [StructLayout(LayoutKind.Sequential)]
  internal class CoreEnvelope
  {
    public int MinX;
    public int MinY;
    public int MaxX;
    public int MaxY;

    public CoreEnvelope()
    {
    }

    public CoreEnvelope(int minX, int minY, int maxX, int maxY)
    {
      MinX = minX;
      MinY = minY;
      MaxX = maxX;
      MaxY = maxY;
    }

    /// <summary>
    /// Rectangle's Right and Bottom lie one past the last pixel, so Width and Height match the
    /// rectangle's own; a 10x4 rectangle at (2,3) becomes 2,3,12,7.
    /// </summary>
    public CoreEnvelope(Rectangle rectangle)
      : this(rectangle.Left, rectangle.Top, rectangle.Right, rectangle.Bottom)
    {
    }

    public CoreEnvelope(CoreEnvelope other)
      : this(other.MinX, other.MinY, other.MaxX, other.MaxY)
    {
    }

    public int Left { get { return MinX; } }
    public int Top { get { return MinY; } }
    public int Right { get { return MaxX; } }
    public int Bottom { get { return MaxY; } }
    public int Width { get { return MaxX - MinX; } }
    public int Height { get { return MaxY - MinY; } }

    public bool IsEmpty
    {
      // Zero-width or inverted ranges count as empty: MinX 5 with MaxX 5 is empty, and so is MinY
      // 8 with MaxY 3.
      get { return MaxX <= MinX || MaxY <= MinY; }
    }

    public Rectangle ToRectangle()
    {
      // FromLTRB takes the same corner convention the Rectangle constructor reads, so converting a
      // rectangle in and back out returns the same rectangle.
      return Rectangle.FromLTRB(MinX, MinY, MaxX, MaxY);
    }
  }

  /// <summary>
  /// The native map of the older map control.
  /// </summary>
  internal class NativeMap : NativeMapHandle
  {
    internal NativeMap(IntPtr handle)
      : base(handle)
    {
    }
  }
}
