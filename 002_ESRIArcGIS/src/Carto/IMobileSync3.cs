/*
 * Declares a COM interface, based on IUnknown, through which managed code drives a mobile sync
 * object. The object is first set up from a map, a map server or a property set. It then answers
 * request streams, builds replicas, and exports or imports changes and attachments as packages on
 * disk, reporting output paths and error text through out parameters.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Carto
{

    #region COM GUIDs

// Disable missing XML comment warnings for COM interop types
#pragma warning disable 1591

    // Interfaces
    [ComImport, EditorBrowsable(EditorBrowsableState.Never), Guid("8EFEEBC0-8C49-442f-B495-E5F9B416C11B"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IMobileSync3
    {
        void Init(ESRI.ArcGIS.Carto.IMap pMap, ESRI.ArcGIS.esriSystem.IPropertySet pProps);

        void ExecuteRequest(ESRI.ArcGIS.esriSystem.IMemoryBlobStream pRequestStream,
            out ESRI.ArcGIS.esriSystem.IMemoryBlobStream ppResponse);

        void InitFromMapServer(ESRI.ArcGIS.Carto.IMapServer pMapServer, ESRI.ArcGIS.esriSystem.IPropertySet pProps);

        void GetMobileMapInfo(out ESRI.ArcGIS.Carto.IMobileMapInfo ppResponse);

        void InitDT(ESRI.ArcGIS.esriSystem.IPropertySet props);
        
        /// <summary>
        /// Each BStr-marshalled out string is released by the marshaller after it has been copied
        /// into a managed string.
        /// </summary>
        void GenerateReplicaMXD(ESRI.ArcGIS.Carto.IMap map, int clientVersion, ESRI.ArcGIS.Geometry.ISpatialReference spatialRef, 
            [MarshalAs(UnmanagedType.BStr)] out string outPackPath, [MarshalAs(UnmanagedType.BStr)] out string outErrorString,
            out int runtimeVersion);

        /// <summary>
        /// In a ComImport interface the declaration order sets the vtable slots, so this member
        /// keeps every method after it at its correct position.
        /// </summary>
        void STUB1();
        void ExportChanges(string inputPackagePath, ESRI.ArcGIS.esriSystem.WKSEnvelope boundingBox, string whereClause,
            [MarshalAs(UnmanagedType.BStr)] out string outPackPath, [MarshalAs(UnmanagedType.BStr)] out string outErrorString);
        void ImportChanges(string inputPackagePath,
            [MarshalAs(UnmanagedType.BStr)] out string outPackPath, [MarshalAs(UnmanagedType.BStr)] out string outErrorString);

        void ExportAttachments(string inputPackagePath,
            out ESRI.ArcGIS.esriSystem.ILongArray ppAttachmentIDs, out ESRI.ArcGIS.esriSystem.IStringArray ppAttachmentURLs,
            [MarshalAs(UnmanagedType.BStr)] out string outErrorString);
        void ImportAttachments(string inputPackagePath, ESRI.ArcGIS.esriSystem.IPropertySet props,
            [MarshalAs(UnmanagedType.BStr)] out string outPackPath, [MarshalAs(UnmanagedType.BStr)] out string outErrorString);
    }
#pragma warning restore 1591

}

    #endregion
