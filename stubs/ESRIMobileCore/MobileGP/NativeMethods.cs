// Stand-in for ESRIMobileCore.dll as the geoprocessing tools call it: compiled into
// ESRI.ArcGIS.Mobile.GP in place of its binding class. The feature source handles the tools pass
// are those of the cache engine stand-in compiled into ESRI.ArcGIS.Mobile (see
// ../NativeMethods.DataPackage.cs), so each entry point is handed on to that engine's entry point
// of the same name.
using System;
using System.Reflection;
using System.Runtime.ExceptionServices;

using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.GP
{
  internal static class NativeMethods
  {
    private static readonly Type MobileCore = typeof(Envelope).Assembly.GetType("ESRI.ArcGIS.Mobile.NativeMethods", true);

    private static object Call(string entryPoint, object[] args)
    {
      MethodInfo method = MobileCore.GetMethod(entryPoint, BindingFlags.Static | BindingFlags.NonPublic);
      try
      {
        return method.Invoke(null, args);
      }
      catch (TargetInvocationException e)
      {
        ExceptionDispatchInfo.Capture(e.InnerException).Throw();
        throw;
      }
    }

    internal static void FIDList_Release(IntPtr vectorHandle)
    {
      Call("FIDList_Release", new object[] { vectorHandle });
    }

    internal static int FIDList_GetLength(IntPtr vectorHandle)
    {
      return (int)Call("FIDList_GetLength", new object[] { vectorHandle });
    }

    private static void FIDList_GetValues(IntPtr vectorHandle, int[] values)
    {
      Call("FIDList_GetValues", new object[] { vectorHandle, values });
    }

    /// <summary>
    /// An invalid handle yields null rather than an empty array.
    /// </summary>
    internal static int[] FIDList_GetFids(FidListHandle fidListHandle)
    {
      if (fidListHandle.IsInvalid)
      {
        return null;
      }
      int[] fids = new int[FIDList_GetLength(fidListHandle)];
      FIDList_GetValues(fidListHandle, fids);
      return fids;
    }

    internal static bool FeatureSource_PackageState(IntPtr featureSourceHandle, string pPath, Envelope extent, string pFilter)
    {
      return (bool)Call("FeatureSource_PackageState", new object[] { featureSourceHandle, pPath, extent, pFilter });
    }

    internal static bool FeatureSource_PackageStateForDownloadAttachments(IntPtr featureSourceHandle, string pPath, int[] attachmentIds, int idCount)
    {
      return (bool)Call("FeatureSource_PackageStateForDownloadAttachments", new object[] { featureSourceHandle, pPath, attachmentIds, idCount });
    }

    internal static bool FeatureSource_PackageEdits(IntPtr featureSourceHandle, string pPath, Envelope extent, string pFilter)
    {
      return (bool)Call("FeatureSource_PackageEdits", new object[] { featureSourceHandle, pPath, extent, pFilter });
    }

    internal static bool FeatureSource_CommitDataPackage(IntPtr featureSourceHandle, Envelope extent, string pPath)
    {
      return (bool)Call("FeatureSource_CommitDataPackage", new object[] { featureSourceHandle, extent, pPath });
    }

    internal static bool FeatureSource_SynchronizeServerDataPackagePrivate(IntPtr featureSourceHandle,
      ref IntPtr addedFids, ref IntPtr updatedFids, ref IntPtr removedFids, ref IntPtr receivedFids, string pPath)
    {
      object[] args = { featureSourceHandle, addedFids, updatedFids, removedFids, receivedFids, pPath };
      bool succeeded = (bool)Call("FeatureSource_SynchronizeServerDataPackage", args);
      addedFids = (IntPtr)args[1];
      updatedFids = (IntPtr)args[2];
      removedFids = (IntPtr)args[3];
      receivedFids = (IntPtr)args[4];
      return succeeded;
    }
  }
}
