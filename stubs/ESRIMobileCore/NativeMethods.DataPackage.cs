// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the data package entry points and FID lists the desktop's geoprocessing tools (ESRI.ArcGIS.Mobile.GP)
// call on a feature source of an open cache. A data package is a file: its attachments (a count
// (Int32), then for each its id (Int32) and whether it is removed (Boolean)), then its features in
// the form of the server's data (see CoreServerData).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
    internal static partial class NativeMethods
    {
        internal static int FIDList_GetLength(IntPtr vectorHandle)
        {
            int[] fids = CoreHandles.Get<int[]>(vectorHandle);
            return fids == null ? 0 : fids.Length;
        }

        internal static void FIDList_GetValues(IntPtr vectorHandle, int[] values)
        {
            Array.Copy(CoreHandles.Of<int[]>(vectorHandle), values, values.Length);
        }

        internal static void FIDList_Release(IntPtr vectorHandle)
        {
            CoreHandles.Release(vectorHandle);
        }

        /// <summary>
        /// The state of the cache in the extent, as the server has to know it to send its changes:
        /// the original versions of the features the filter selects.
        /// </summary>
        internal static bool FeatureSource_PackageState(IntPtr featureSourceHandle, string path, Envelope extent, string filter)
        {
            CoreLayer layer = LayerOf(featureSourceHandle);
            WritePackage(path, layer, new CoreAttachment[0], new int[0], layer.Select(EditState.Original, extent, filter, null), new int[0]);
            return true;
        }

        /// <summary>
        /// The attachments whose files are asked for.
        /// </summary>
        internal static bool FeatureSource_PackageStateForDownloadAttachments(IntPtr featureSourceHandle, string path, int[] attachmentIds, int idCount)
        {
            CoreLayer layer = LayerOf(featureSourceHandle);
            CoreAttachment[] asked = attachmentIds.Take(idCount).Select(id => new CoreAttachment { Id = id }).ToArray();
            WritePackage(path, layer, asked, new int[0], new CoreFeature[0], new int[0]);
            return true;
        }

        /// <summary>
        /// The edits to send: the features added and modified in the extent with the ids of those
        /// deleted there, and the attachments added and deleted.
        /// </summary>
        internal static bool FeatureSource_PackageEdits(IntPtr featureSourceHandle, string path, Envelope extent, string filter)
        {
            CoreLayer layer = LayerOf(featureSourceHandle);
            WritePackage(path, layer,
                layer.SelectAttachments(EditState.Added, null), layer.SelectAttachments(EditState.Deleted, null).Select(a => a.Id),
                layer.Select(EditState.Added, extent, filter, null).Concat(layer.Select(EditState.Modified, extent, filter, null)),
                layer.Select(EditState.Deleted, extent, filter, null).Select(f => f.Fid));
            return true;
        }

        /// <summary>
        /// The server's answer to the edits sent: the edits it names were taken. Its features are
        /// committed under their ids, its attachments committed or, when removed, taken out.
        /// </summary>
        internal static bool FeatureSource_CommitDataPackage(IntPtr featureSourceHandle, Envelope extent, string path)
        {
            CoreLayer layer = LayerOf(featureSourceHandle);
            List<int> taken = new List<int>(), added = new List<int>(), removed = new List<int>();
            List<CoreFeature> features = ReadPackage(path, layer, added, removed, taken);
            taken.AddRange(features.Select(f => f.Fid));
            layer.Cache.InTransaction(delegate
            {
                layer.Commit(taken.ToArray(), null, taken.Count);
                layer.CommitAttachments(added.ToArray(), added.Count);
                layer.RemoveAttachments(removed.ToArray(), removed.Count);
                return true;
            });
            return true;
        }

        /// <summary>
        /// The server's changes: its features replace the original versions of those that differ
        /// or are new; features it removed go when they are not edited here. Every feature it sent
        /// is received.
        /// </summary>
        internal static bool FeatureSource_SynchronizeServerDataPackage(IntPtr featureSourceHandle, ref IntPtr addedFids, ref IntPtr updatedFids, ref IntPtr removedFids, ref IntPtr receivedFids, string path)
        {
            CoreLayer layer = LayerOf(featureSourceHandle);
            List<int> removedByServer = new List<int>();
            List<CoreFeature> features = ReadPackage(path, layer, new List<int>(), new List<int>(), removedByServer);
            List<int> added = new List<int>(), updated = new List<int>();
            int[] removed = layer.Cache.InTransaction(delegate
            {
                foreach (CoreFeature feature in features)
                {
                    CoreFeature held = layer.Select(EditState.Original, null, null, new[] { feature.Fid }).FirstOrDefault();
                    if (held != null && held.Checksum == feature.Checksum)
                    {
                        continue;
                    }
                    (held == null ? added : updated).Add(feature.Fid);
                    layer.SaveOriginal(feature);
                }
                return removedByServer.Count == 0 ? new int[0] : layer.RemoveUnedited(null, null, removedByServer.ToArray());
            });
            addedFids = CoreHandles.New(added.ToArray());
            updatedFids = CoreHandles.New(updated.ToArray());
            removedFids = CoreHandles.New(removed);
            receivedFids = CoreHandles.New(features.Select(f => f.Fid).ToArray());
            return true;
        }

        private static void WritePackage(string path, CoreLayer layer, IEnumerable<CoreAttachment> attachments, IEnumerable<int> removedAttachments, IEnumerable<CoreFeature> features, IEnumerable<int> removedFeatures)
        {
            using (BinaryWriter writer = new BinaryWriter(File.Create(path)))
            {
                int[] kept = attachments.Select(a => a.Id).ToArray(), removed = removedAttachments.ToArray();
                writer.Write(kept.Length + removed.Length);
                foreach (int id in kept.Concat(removed))
                {
                    writer.Write(id);
                    writer.Write(Array.IndexOf(removed, id) >= 0);
                }
                CoreServerData.WriteFeatures(writer.BaseStream, layer, features, removedFeatures);
            }
        }

        /// <summary>
        /// The features of a package; the ids of its attachments and of its removed features go
        /// to the lists given.
        /// </summary>
        private static List<CoreFeature> ReadPackage(string path, CoreLayer layer, List<int> attachments, List<int> removedAttachments, List<int> removedFeatures)
        {
            byte[] data = File.ReadAllBytes(path);
            int count = BitConverter.ToInt32(data, 0);
            for (int i = 0; i < count; i++)
            {
                int offset = 4 + i * 5;
                (data[offset + 4] != 0 ? removedAttachments : attachments).Add(BitConverter.ToInt32(data, offset));
            }
            return CoreServerData.ReadFeatures(layer, data, 4 + count * 5, removedFeatures);
        }
    }
}
