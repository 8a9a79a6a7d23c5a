/*
 * Wraps a native attachment reader pointer as a critical handle, converts implicitly to and from
 * IntPtr, and calls the native release function when the handle is released.
 */
using System;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
    internal class AttachmentReaderHandle : CriticalHandleZeroIsInvalid
    {
        public static implicit operator IntPtr(AttachmentReaderHandle criticalHandle)
        {
            return criticalHandle.handle;
        }

        /// <summary>
        /// Each conversion creates a new wrapper, so converting the same pointer twice gives two
        /// wrapper objects.
        /// </summary>
        public static implicit operator AttachmentReaderHandle(IntPtr handle)
        {
            return new AttachmentReaderHandle(handle);
        }

        private AttachmentReaderHandle(IntPtr handle) : base(handle)
        {
        }

        internal AttachmentReaderHandle() : base(IntPtr.Zero)
        {
        }

        protected override bool ReleaseHandle()
        {       
            NativeMethods.AttachmentReader_Release(handle);
            return base.ReleaseHandle();
        }
    }
}
