/*
 * Owns a native domain schema pointer as a critical handle, so DomainSchema_Release runs for it
 * when the handle is released; the implicit conversions let the handle and a raw IntPtr stand in
 * for each other.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Security;
using System.Security.Permissions;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
    // Secure Handle for DomainSchemaHandle
    [SecurityCritical(SecurityCriticalScope.Explicit)]
    [HostProtection(MayLeakOnAbort = true)]
    [NullZeroStylePInvoke]
    internal class DomainSchemaHandle : CriticalHandleZeroIsInvalid
    {
        public static implicit operator IntPtr(DomainSchemaHandle criticalHandle)
        {
            return criticalHandle.handle;
        }

        /// <summary>
        /// Each conversion from IntPtr creates a new handle object that takes ownership of that
        /// pointer.
        /// </summary>
        public static implicit operator DomainSchemaHandle(IntPtr coreHandle)
        {
            return new DomainSchemaHandle(coreHandle);
        }

        private DomainSchemaHandle(IntPtr coreHandle)
            : base(coreHandle)
        {
        }

        internal DomainSchemaHandle()
            : base(IntPtr.Zero)
        { }

        [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
        protected override bool ReleaseHandle()
        {
            // The native release runs first, and the returned result comes from the base
            // implementation.
            NativeMethods.DomainSchema_Release(base.handle);
            return base.ReleaseHandle();
        }
    }
}
