namespace ESRI.ArcGIS.Mobile
{
    using System;
    using System.Runtime.InteropServices;

    using ESRI.ArcGIS.Mobile.CoreApi;
    using ESRI.ArcGIS.Mobile.Native;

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
    }
}
