/*
 * Wraps a native attachment pointer in a critical handle so it is released exactly once. Implicit
 * conversions let it pass to and from native calls as an IntPtr.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Runtime.Versioning;
using System.Security;
using System.Security.Permissions;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
    internal class AttachmentHandle : CriticalHandleZeroIsInvalid
    {
        #region Ctor, Cast, and Release

        public static implicit operator System.IntPtr(AttachmentHandle criticalHandle)
        {
            return criticalHandle.handle;
        }

        public static implicit operator AttachmentHandle(System.IntPtr handle)
        {
            return new AttachmentHandle(handle);
        }

        private AttachmentHandle(System.IntPtr handle)
            : base(handle)
        {
        }

        /// <summary>
        /// Starts at zero, which the base class treats as invalid until a native call assigns a
        /// real pointer.
        /// </summary>
        internal AttachmentHandle()
            : base(System.IntPtr.Zero)
        {
        }

        protected override bool ReleaseHandle()
        {
            // Frees the native attachment before the base class completes its own release and
            // reports the result.
            CoreApi.NativeMethods.Attachment_Release(this.handle);
            return base.ReleaseHandle();
        }
        #endregion
    }
}
