/*
 * A critical handle base that treats a zero pointer as invalid; its release frees nothing itself
 * and only zeroes the stored pointer.
 */
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
  internal abstract class CriticalHandleZeroIsInvalid : CriticalHandle
  {
    protected CriticalHandleZeroIsInvalid(IntPtr invalidHandleValue) :
      base(invalidHandleValue) { }

    /// <summary>
    /// The raw pointer; this object still owns it.
    /// </summary>
    internal IntPtr Handle
    {
      get { return handle; }
    }

    protected override bool ReleaseHandle()
    {
      handle = IntPtr.Zero;
      return true;
    }

    /// <summary>
    /// Checks for zero, whatever invalid value the constructor passed.
    /// </summary>
    override public bool IsInvalid
    {
      get { return handle == IntPtr.Zero; }
    }
  }
}
