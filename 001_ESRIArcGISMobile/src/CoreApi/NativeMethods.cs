namespace ESRI.ArcGIS.Mobile.CoreApi
{
    using System;
    using System.Runtime.InteropServices;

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
    }
}
