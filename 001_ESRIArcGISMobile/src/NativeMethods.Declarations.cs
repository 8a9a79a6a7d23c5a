namespace ESRI.ArcGIS.Mobile
{
    using System;
    using System.Drawing;
    using System.Runtime.InteropServices;

    using ESRI.ArcGIS.Mobile.Geometries;

    using ESRI.ArcGIS.Mobile.CoreApi;
    using ESRI.ArcGIS.Mobile.Native;

    using Point = System.Drawing.Point;

    /// <summary>
    /// Entry points of the native core that the map, layer and cache classes call and that
    /// NativeMethods.cs does not declare.
    /// </summary>
    internal static partial class NativeMethods
    {
        /// <summary>
        /// Called by the native map when an external map layer is to draw itself on the canvas.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool DrawCallback(IntPtr contextHandle);

        /// <summary>
        /// Called by the native map while it renders, and once when it is done.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void MapRenderProgressCallback(IntPtr contextHandle, RenderProgress renderProgress, CoreRectangle updateRect);

        /// <summary>
        /// Called by the native map when the graphic layers are to be drawn on top of the map layers.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool MapRenderingGraphicLayersCallback(IntPtr contextHandle);

        #region Map conversions in the form the map controls call them

        internal static Point Map_ConvertPointToScreen(IntPtr mapHandle, double x, double y)
        {
            Point point = Point.Empty;
            Map_ConvertPointToScreen(mapHandle, ref point, ref x, ref y);
            return point;
        }

        internal static Coordinate Map_ConvertPointToMap(IntPtr mapHandle, Point screenPoint)
        {
            double x = 0;
            double y = 0;
            Map_ConvertPointToMap(mapHandle, ref x, ref y, ref screenPoint);
            return new Coordinate(x, y);
        }

        internal static Rectangle Map_ConvertRectToScreen(IntPtr mapHandle, Envelope extent)
        {
            CoreEnvelope rect = new CoreEnvelope();
            Map_ConvertRectToScreen(mapHandle, rect, extent, true);
            return rect.ToRectangle();
        }

        internal static Envelope Map_ConvertRectToMap(IntPtr mapHandle, Rectangle screenExtent)
        {
            Envelope extent = new Envelope();
            Map_ConvertRectToMap(mapHandle, extent, new CoreEnvelope(screenExtent), true);
            return extent;
        }

        internal static double Map_ConvertDistanceToMap(IntPtr mapHandle, int screenDistance)
        {
            double distance = 0;
            Map_ConvertDistanceToMap(mapHandle, ref distance, screenDistance);
            return distance;
        }

        internal static int Map_ConvertDistanceToScreen(IntPtr mapHandle, double mapDistance)
        {
            return Map_ConvertDistanceToScreen(mapHandle, ref mapDistance);
        }

        internal static Envelope Map_GetCurrentExtent(IntPtr mapHandle)
        {
            Envelope extent = new Envelope();
            Map_QueryCurrentExtent(mapHandle, extent);
            return extent;
        }

        #endregion
    }
}
