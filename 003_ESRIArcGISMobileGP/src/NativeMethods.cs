using System;

using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;

using Microsoft.Win32.SafeHandles;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.GP
{
    #region  object handle/safe handle for program fid list 
    
    // A second copy of FidListHandle; FIDListHandle.cs is the one built, as it also wraps the
    // list pointers the synchronize call hands back.
#if SAFE_FID_LIST_HANDLE

    // a safe pointer object
    internal class FidListHandle : SafeHandleZeroOrMinusOneIsInvalid
    {
      /// <summary>
      /// Passing true makes the handle owned, so ReleaseHandle frees the native list when the
      /// handle is disposed or finalized.
      /// </summary>
      internal FidListHandle() : base(true) { }

      public static explicit operator IntPtr(FidListHandle fidListHandle)
      {
        return fidListHandle.handle;
      }

      /// <summary>
      /// ReleaseHandle may run during finalization in a constrained region, so it must not throw or
      /// allocate; it only calls the native release and clears the pointer.
      /// </summary>
      [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
      protected override bool ReleaseHandle()
      {
        if (handle != IntPtr.Zero)
        {
          ESRI.ArcGIS.Mobile.GP.NativeMethods.FIDList_Release(this.handle);
          handle = IntPtr.Zero;
        }

        return true;
      }
    }

#endif
    #endregion



    internal static class NativeMethods
    {

    internal const string MobileCoreDllName = "ESRIMobileCore.dll";

    // mobile specific interop
    [DllImport(MobileCoreDllName, EntryPoint = "FIDList_Release")]
    internal static extern void FIDList_Release(IntPtr vectorHandle);

    [DllImport(MobileCoreDllName, EntryPoint = "FIDList_GetLength")]
    internal static extern int FIDList_GetLength(IntPtr vectorHandle);

    [DllImport(MobileCoreDllName, EntryPoint = "FIDList_GetValues")]
    private static extern void FIDList_GetValues(
      IntPtr vectorHandle,
      [In, Out] int[] values);

    /// <summary>
    /// An invalid handle, zero or minus one, yields null rather than an empty array; callers must
    /// check for null.
    /// </summary>
    internal static int[] FIDList_GetFids(FidListHandle fidListHandle)
    {
      if (fidListHandle.IsInvalid)
      {
        return null;
      }
      // The array is sized from the native length first because the native fill writes exactly
      // that many values into the buffer it is given.
      int fcount = FIDList_GetLength((IntPtr)fidListHandle);
      int[] fids = new int[fcount];
      FIDList_GetValues((IntPtr)fidListHandle, fids);
     
      return fids;
    }


    [DllImport(MobileCoreDllName, EntryPoint = "FeatureSource_PackageState")]
    internal static extern bool FeatureSource_PackageState(
             IntPtr featureSourceHandle,
             [MarshalAs(UnmanagedType.LPWStr)] string pPath,
             Envelope extent,
             [MarshalAs(UnmanagedType.LPWStr)] string pFilter);

    [DllImport(MobileCoreDllName, EntryPoint = "FeatureSource_PackageStateForDownloadAttachments")]
    internal static extern bool FeatureSource_PackageStateForDownloadAttachments(
             IntPtr featureSourceHandle,
             [MarshalAs(UnmanagedType.LPWStr)] string pPath,
             int[] attachmentIds, int idCount);

    [DllImport(MobileCoreDllName, EntryPoint = "FeatureSource_PackageEdits")]
    internal static extern bool FeatureSource_PackageEdits(
             IntPtr featureSourceHandle,
             [MarshalAs(UnmanagedType.LPWStr)]string pPath,
             Envelope extent,
             [MarshalAs(UnmanagedType.LPWStr)]string pFilter);

    [DllImport(MobileCoreDllName, EntryPoint = "FeatureSource_CommitDataPackage")]
    internal static extern bool FeatureSource_CommitDataPackage(
            IntPtr featureSourceHandle,
            Envelope extent,
            [MarshalAs(UnmanagedType.LPWStr)]string pPath);

    /// <summary>
    /// The four fid arguments come back as native list handles, which can be wrapped in
    /// FidListHandle and read with FIDList_GetFids.
    /// </summary>
    [DllImport(MobileCoreDllName, EntryPoint = "FeatureSource_SynchronizeServerDataPackage")]
    internal static extern bool FeatureSource_SynchronizeServerDataPackagePrivate(
            IntPtr featureSourceHandle,
            [In, Out]ref IntPtr addedFids,
            [In, Out]ref IntPtr updatedFids,
            [In, Out]ref IntPtr removedFids,

            [In, Out]ref IntPtr receivedFids,

            [MarshalAs(UnmanagedType.LPWStr)] string pPath);
  
  }
}
