using System;

using ESRI.ArcGIS.Mobile.GP;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Geoprocessing
{
  /// <summary>
  /// The cache engine's data package calls on a feature source: package its state or its edits
  /// into a file, commit an answer package, and apply a server package, reporting the feature ids
  /// it added, updated, removed and received.
  /// </summary>
  internal static class DataPackageSyncUtility
  {
    internal static bool FeatureSourcePackageState(IntPtr featureSourceHandle, string path, Envelope extent, string filter)
    {
      return NativeMethods.FeatureSource_PackageState(featureSourceHandle, path, extent, filter);
    }

    internal static bool FeatureSourcePackageStateForDownloadAttachments(IntPtr featureSourceHandle, string path, int[] attachmentIds)
    {
      return NativeMethods.FeatureSource_PackageStateForDownloadAttachments(featureSourceHandle, path, attachmentIds, attachmentIds.Length);
    }

    internal static bool FeatureSourcePackageEdits(IntPtr featureSourceHandle, string path, Envelope extent, string filter)
    {
      return NativeMethods.FeatureSource_PackageEdits(featureSourceHandle, path, extent, filter);
    }

    internal static bool FeatureSourceCommitDataPackage(IntPtr featureSourceHandle, Envelope extent, string path)
    {
      return NativeMethods.FeatureSource_CommitDataPackage(featureSourceHandle, extent, path);
    }

    /// <summary>
    /// The engine hands back its id lists; each is read and then released.
    /// </summary>
    internal static bool FeatureSourceSynchronizeServerDataPackage(IntPtr featureSourceHandle,
      ref int[] added, ref int[] updated, ref int[] removed, ref int[] received, string path)
    {
      IntPtr addedList = IntPtr.Zero;
      IntPtr updatedList = IntPtr.Zero;
      IntPtr removedList = IntPtr.Zero;
      IntPtr receivedList = IntPtr.Zero;
      bool succeeded = NativeMethods.FeatureSource_SynchronizeServerDataPackagePrivate(featureSourceHandle,
        ref addedList, ref updatedList, ref removedList, ref receivedList, path);

      added = ReadFids(addedList);
      updated = ReadFids(updatedList);
      removed = ReadFids(removedList);
      received = ReadFids(receivedList);
      return succeeded;
    }

    private static int[] ReadFids(IntPtr list)
    {
      using (FidListHandle handle = list)
      {
        return NativeMethods.FIDList_GetFids(handle);
      }
    }
  }
}
