namespace ESRI.ArcGIS.Mobile.CoreApi
{
    using System;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.Runtime.InteropServices;

    using ESRI.ArcGIS.Mobile.FeatureCaching;
    using ESRI.ArcGIS.Mobile.Geometries;

    using Point = System.Drawing.Point;

    /// <summary>
    /// Entry points of the native core called by the 10.x handle classes and readers.
    /// </summary>
    internal static class NativeMethods
    {
        internal const string c_mobileCoreDllName = "ESRIMobileCore.dll";

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Feature_Release(IntPtr featureHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Attachment_Release(IntPtr attachmentHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void AttachmentReader_Release(IntPtr attachmentReaderHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void DomainSchema_Release(IntPtr domainSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FIDList_Release(IntPtr fidListHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MapLayer_Release(IntPtr mapLayerHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_Release(IntPtr mapHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void RendererSchema_Release(IntPtr rendererSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureReader_GetCurrentFeature(IntPtr readerNativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureReader_GetFeatureWriter(IntPtr readerNativeHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureReader_MoveNext(IntPtr readerNativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureReader_Release(IntPtr readerNativeHandle);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern IntPtr FeatureSource_CreateFeatureReader(IntPtr nativeHandle, EditState _requestedEditState, [In, Out] Envelope extent, [MarshalAs(UnmanagedType.LPWStr)] string whereClause, int[] array, [MarshalAs(UnmanagedType.U1)] bool lockedRead);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureWriter_AddFeature(IntPtr writerNativeHandle, IntPtr featureHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureWriter_DeleteFeature(IntPtr writerNativeHandle, IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureWriter_ModifyFeature(IntPtr writerNativeHandle, IntPtr featureHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureWriter_Release(IntPtr writerNativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MutableFeature_Copy(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MutableFeature_Create(IntPtr nativeHandle, int getFid);

        [DllImport(c_mobileCoreDllName)]
        internal static extern Point ImageMarkerPaintOpSchema_GetAnchorPoint(IntPtr paintOpHandle);

        [DllImport(c_mobileCoreDllName)]
        private static extern Size ImageMarkerPaintOpSchema_GetImageSize(IntPtr paintOpHandle);

        [DllImport(c_mobileCoreDllName)]
        private static extern void ImageMarkerPaintOpSchema_CopyImageData(IntPtr paintOpHandle, IntPtr bits, int stride);

        /// <summary>
        /// The marker's picture; null when the paint operation has none.
        /// </summary>
        internal static Bitmap ImageMarkerPaintOpSchema_GetImageData(IntPtr paintOpHandle)
        {
            Size size = ImageMarkerPaintOpSchema_GetImageSize(paintOpHandle);
            if (size.Width <= 0 || size.Height <= 0)
            {
                return null;
            }
            Bitmap bitmap = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
            BitmapData data = bitmap.LockBits(new Rectangle(Point.Empty, size), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            try
            {
                ImageMarkerPaintOpSchema_CopyImageData(paintOpHandle, data.Scan0, data.Stride);
            }
            finally
            {
                bitmap.UnlockBits(data);
            }
            return bitmap;
        }
    }
}
