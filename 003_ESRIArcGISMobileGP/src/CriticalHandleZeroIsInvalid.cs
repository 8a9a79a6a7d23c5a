/*
 * Critical handle base that treats a zero handle as invalid; its release only resets the handle to
 * zero and reports success, so subclasses must free the resource first.
 */
using System.Runtime.InteropServices;


namespace ESRI.ArcGIS.Mobile.GP
{
  internal abstract class CriticalHandleZeroIsInvalid : CriticalHandle
  {
    protected CriticalHandleZeroIsInvalid(System.IntPtr invalidHandleValue) :
      base(invalidHandleValue) { }

    protected override bool ReleaseHandle()
    {
      handle = System.IntPtr.Zero;
      return true;
    }

    override public bool IsInvalid
    {
      get { return handle == System.IntPtr.Zero; }
    }
  }
}
