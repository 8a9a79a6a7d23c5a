/*
 * Wraps a native FID list pointer, converts it implicitly to and from IntPtr, and frees the list
 * through FIDList_Release when the handle is released.
 */
namespace ESRI.ArcGIS.Mobile.CoreApi
{
    using System;
    using System.Runtime.ConstrainedExecution;

    internal class FidListHandle : CriticalHandleZeroIsInvalid
    {
        public static implicit operator IntPtr(FidListHandle criticalHandle)
        {
            return criticalHandle.handle;
        }

        /// <summary>
        /// Each conversion creates a new wrapper that takes charge of releasing the given pointer.
        /// </summary>
        public static implicit operator FidListHandle(IntPtr handle)
        {
            return new FidListHandle(handle);
        }

        private FidListHandle(IntPtr handle)
            : base(handle)
        {
        }

        internal FidListHandle()
            : base(IntPtr.Zero)
        {
        }

        protected override bool ReleaseHandle()
        {
            // The native list is freed first, then the base release runs and its result is
            // returned.
            NativeMethods.FIDList_Release(this.handle);
            return base.ReleaseHandle();
        }
    }
}
