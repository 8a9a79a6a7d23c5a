// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// compiled in place of the CoreApi binding class the 10.x handle classes and readers call; it hands
// on to the root stand-in.
using System;
using System.Drawing;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.Geometries;
using MapNativeMethods = ESRI.ArcGIS.Mobile.NativeMethods;
using Point = System.Drawing.Point;

namespace ESRI.ArcGIS.Mobile.CoreApi
{
    internal static class NativeMethods
    {
        internal static void Feature_Release(IntPtr featureHandle)
        {
            CoreHandles.Release(featureHandle);
        }

        internal static void Attachment_Release(IntPtr attachmentHandle)
        {
            CoreHandles.Release(attachmentHandle);
        }

        internal static void AttachmentReader_Release(IntPtr attachmentReaderHandle)
        {
            CoreHandles.Release(attachmentReaderHandle);
        }

        internal static void DomainSchema_Release(IntPtr domainSchemaHandle)
        {
            CoreHandles.Release(domainSchemaHandle);
        }

        internal static void FIDList_Release(IntPtr fidListHandle)
        {
            CoreHandles.Release(fidListHandle);
        }

        internal static void MapLayer_Release(IntPtr mapLayerHandle)
        {
            CoreHandles.Release(mapLayerHandle);
        }

        internal static void Map_Release(IntPtr mapHandle)
        {
            CoreHandles.Release(mapHandle);
        }

        internal static void RendererSchema_Release(IntPtr rendererSchemaHandle)
        {
            CoreHandles.Release(rendererSchemaHandle);
        }

        internal static IntPtr FeatureReader_GetCurrentFeature(IntPtr readerNativeHandle)
        {
            CoreFeature current = CoreHandles.Of<CoreFeatureReader>(readerNativeHandle).Current;
            return CoreHandles.New(current == null ? null : current.Copy());
        }

        internal static IntPtr FeatureReader_GetFeatureWriter(IntPtr readerNativeHandle)
        {
            return MapNativeMethods.FeatureReader_GetFeatureWriter(readerNativeHandle);
        }

        internal static bool FeatureReader_MoveNext(IntPtr readerNativeHandle)
        {
            return MapNativeMethods.FeatureReader_MoveNext(readerNativeHandle);
        }

        internal static void FeatureReader_Release(IntPtr readerNativeHandle)
        {
            CoreHandles.Release(readerNativeHandle);
        }

        internal static IntPtr FeatureSource_CreateFeatureReader(IntPtr nativeHandle, EditState requestedEditState, Envelope extent, string whereClause, int[] array, bool lockedRead)
        {
            CoreLayer layer = CoreHandles.Of<CoreLayer>(nativeHandle);
            return CoreHandles.New(new CoreFeatureReader { Layer = layer, Features = layer.Select(requestedEditState, extent, whereClause, array) });
        }

        internal static bool FeatureWriter_AddFeature(IntPtr writerNativeHandle, IntPtr featureHandle)
        {
            return MapNativeMethods.FeatureWriter_AddFeature(writerNativeHandle, featureHandle);
        }

        internal static void FeatureWriter_DeleteFeature(IntPtr writerNativeHandle, IntPtr nativeHandle)
        {
            MapNativeMethods.FeatureWriter_DeleteFeature(writerNativeHandle, nativeHandle);
        }

        internal static bool FeatureWriter_ModifyFeature(IntPtr writerNativeHandle, IntPtr featureHandle)
        {
            return MapNativeMethods.FeatureWriter_ModifyFeature(writerNativeHandle, featureHandle);
        }

        internal static void FeatureWriter_Release(IntPtr writerNativeHandle)
        {
            CoreHandles.Release(writerNativeHandle);
        }

        internal static IntPtr MutableFeature_Copy(IntPtr nativeHandle)
        {
            return CoreHandles.New(CoreHandles.Of<CoreFeature>(nativeHandle).Copy());
        }

        internal static IntPtr MutableFeature_Create(IntPtr nativeHandle, int fid)
        {
            return CoreHandles.New(new CoreFeature(CoreHandles.Of<CoreLayer>(nativeHandle), fid));
        }

        internal static Point ImageMarkerPaintOpSchema_GetAnchorPoint(IntPtr paintOpHandle)
        {
            return MapNativeMethods.ImageMarkerPaintOpSchema_GetAnchorPoint(paintOpHandle);
        }

        internal static Bitmap ImageMarkerPaintOpSchema_GetImageData(IntPtr paintOpHandle)
        {
            return MapNativeMethods.ImageMarkerPaintOpSchema_GetImageData(paintOpHandle);
        }
    }
}
