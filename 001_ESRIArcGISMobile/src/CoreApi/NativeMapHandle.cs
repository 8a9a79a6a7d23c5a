using System;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
  /// <summary>
  /// Handle of the native map that a map control draws through.
  /// </summary>
  internal class NativeMapHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator IntPtr(NativeMapHandle criticalHandle)
    {
      return criticalHandle == null ? IntPtr.Zero : criticalHandle.handle;
    }

    public static implicit operator NativeMapHandle(IntPtr handle)
    {
      return new NativeMapHandle(handle);
    }

    internal NativeMapHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal NativeMapHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      NativeMethods.Map_Release(this.handle);
      return base.ReleaseHandle();
    }
  }
}
