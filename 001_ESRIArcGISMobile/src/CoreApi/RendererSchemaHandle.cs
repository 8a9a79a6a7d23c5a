/*
 * Owns a native renderer schema pointer as a critical handle whose release calls
 * RendererSchema_Release; implicit conversions let a raw IntPtr and the handle be passed in place
 * of each other.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Security;
using System.Security.Permissions;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
    // Secure Handle for RendererSchemaHandle
    [SecurityCritical(SecurityCriticalScope.Explicit)]
    [HostProtection(MayLeakOnAbort = true)]
    [NullZeroStylePInvoke]
    internal class RendererSchemaHandle : CriticalHandleZeroIsInvalid
    {
        public static implicit operator IntPtr(RendererSchemaHandle criticalHandle)
        {
            return criticalHandle.handle;
        }

        /// <summary>
        /// Every conversion from IntPtr wraps the pointer in a fresh handle, which then owns it.
        /// </summary>
        public static implicit operator RendererSchemaHandle(IntPtr coreHandle)
        {
            return new RendererSchemaHandle(coreHandle);
        }

        private RendererSchemaHandle(IntPtr coreHandle)
            : base(coreHandle)
        {
        }

        internal RendererSchemaHandle()
            : base(IntPtr.Zero)
        {
        }

        [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
        protected override bool ReleaseHandle()
        {
            // The native pointer is released before the base implementation supplies the return
            // value.
            NativeMethods.RendererSchema_Release(base.handle);
            return base.ReleaseHandle();
        }
    }
}
