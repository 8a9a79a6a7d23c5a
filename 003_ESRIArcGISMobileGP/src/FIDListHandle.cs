/*
 * Wraps a native FID list pointer, with implicit conversions to and from IntPtr; on release it
 * calls FIDList_Release on the pointer, then the base resets it to zero.
 */
namespace ESRI.ArcGIS.Mobile.GP
{
  internal class FidListHandle : CriticalHandleZeroIsInvalid
  {
    public static implicit operator System.IntPtr(FidListHandle criticalHandle)
    {
      return criticalHandle.handle;
    }

    public static implicit operator FidListHandle(System.IntPtr handle)
    {
      return new FidListHandle(handle);
    }

    FidListHandle(System.IntPtr handle)
      : base(handle)
    {}

    internal FidListHandle() :
      base(System.IntPtr.Zero)
    {}

    protected override bool ReleaseHandle()
    {
      NativeMethods.FIDList_Release(handle);
      return base.ReleaseHandle();
    }
  }
}
