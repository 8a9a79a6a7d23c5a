/*
 * Wraps a native feature pointer in a critical handle so it is released exactly once. Implicit
 * conversions turn it into, and create it from, an IntPtr for native calls.
 */
using System;
using System.Runtime.ConstrainedExecution;
using System.Runtime.Versioning;
using System.Security;
using System.Security.Permissions;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
  internal class FeatureHandle : CriticalHandleZeroIsInvalid
  {
    #region Ctor, Cast, and Release

    public static implicit operator IntPtr(FeatureHandle criticalHandle)
    {
      return criticalHandle.handle;
    }

    public static implicit operator FeatureHandle(IntPtr handle)
    {
      return new FeatureHandle(handle);
    }

    private FeatureHandle(IntPtr handle)
      : base(handle)
    {
    }

    internal FeatureHandle()
      : base(IntPtr.Zero)
    {
    }

    protected override bool ReleaseHandle()
    {
      // Frees the native feature before the base release runs and returns its result.
      CoreApi.NativeMethods.Feature_Release(this.handle);
      return base.ReleaseHandle();
    }
    #endregion
  }
}
