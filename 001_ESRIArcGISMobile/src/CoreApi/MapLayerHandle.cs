/*
 * Wraps a native map layer pointer in a critical handle that calls the native release function
 * when freed, with implicit conversions so interop code can pass and receive it as an IntPtr.
 */
using System;
using System.Security.Permissions;
using System.Runtime.ConstrainedExecution;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
    [
      HostProtection(SecurityAction.LinkDemand, MayLeakOnAbort=true),
      SecurityPermission(SecurityAction.Demand, UnmanagedCode=true)
    ]
    internal class MapLayerHandle : CriticalHandleZeroIsInvalid
    {
        public static implicit operator IntPtr(MapLayerHandle criticalHandle)
        {
            return criticalHandle.handle;
        }

        /// <summary>
        /// Converting IntPtr.Zero gives a handle whose IsInvalid is true.
        /// </summary>
        public static implicit operator MapLayerHandle(IntPtr handle)
        {
            return new MapLayerHandle(handle);
        }

        private MapLayerHandle(IntPtr handle) : base(handle) { }

        /// <summary>
        /// Starts at zero, which counts as invalid, until a handle value is set.
        /// </summary>
        internal MapLayerHandle() : base(IntPtr.Zero) { }

        protected override bool ReleaseHandle()
        {
            NativeMethods.MapLayer_Release(handle);
            return base.ReleaseHandle();
        }
    }
}
