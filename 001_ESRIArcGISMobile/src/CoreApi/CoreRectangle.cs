using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
  /// <summary>
  /// A rectangle in device pixels as origin and size, as the 10.x renderer reports redraw areas.
  /// </summary>
  [StructLayout(LayoutKind.Sequential)]
  internal class CoreRectangle
  {
    public int XOrigin;
    public int YOrigin;
    public int Width;
    public int Height;

    public CoreRectangle()
    {
    }

    public CoreRectangle(CoreRectangle other)
    {
      XOrigin = other.XOrigin;
      YOrigin = other.YOrigin;
      Width = other.Width;
      Height = other.Height;
    }
  }
}
