namespace ESRI.ArcGIS.Mobile
{
    using System;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.Runtime.InteropServices;

    using ESRI.ArcGIS.Mobile.FeatureCaching;
    using ESRI.ArcGIS.Mobile.SpatialReferences;

    using ESRI.ArcGIS.Mobile.Geometries;

    using ESRI.ArcGIS.Mobile.CoreApi;
    using ESRI.ArcGIS.Mobile.Native;

    using Point = System.Drawing.Point;

    /// <summary>
    /// Entry points of the native core that the map, layer and cache classes call and that
    /// NativeMethods.cs does not declare.
    /// </summary>
    internal static partial class NativeMethods
    {
        /// <summary>
        /// Called by the native map when an external map layer is to draw itself on the canvas.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool DrawCallback(IntPtr contextHandle);

        /// <summary>
        /// Called by the native map while it renders, and once when it is done.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void MapRenderProgressCallback(IntPtr contextHandle, RenderProgress renderProgress, CoreRectangle updateRect);

        /// <summary>
        /// Called by the native map when the graphic layers are to be drawn on top of the map layers.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool MapRenderingGraphicLayersCallback(IntPtr contextHandle);

        #region Map conversions in the form the map controls call them

        internal static Point Map_ConvertPointToScreen(IntPtr mapHandle, double x, double y)
        {
            Point point = Point.Empty;
            Map_ConvertPointToScreen(mapHandle, ref point, ref x, ref y);
            return point;
        }

        internal static Coordinate Map_ConvertPointToMap(IntPtr mapHandle, Point screenPoint)
        {
            double x = 0;
            double y = 0;
            Map_ConvertPointToMap(mapHandle, ref x, ref y, ref screenPoint);
            return new Coordinate(x, y);
        }

        internal static Rectangle Map_ConvertRectToScreen(IntPtr mapHandle, Envelope extent)
        {
            CoreEnvelope rect = new CoreEnvelope();
            Map_ConvertRectToScreen(mapHandle, rect, extent, true);
            return rect.ToRectangle();
        }

        internal static Envelope Map_ConvertRectToMap(IntPtr mapHandle, Rectangle screenExtent)
        {
            Envelope extent = new Envelope();
            Map_ConvertRectToMap(mapHandle, extent, new CoreEnvelope(screenExtent), true);
            return extent;
        }

        internal static double Map_ConvertDistanceToMap(IntPtr mapHandle, int screenDistance)
        {
            double distance = 0;
            Map_ConvertDistanceToMap(mapHandle, ref distance, screenDistance);
            return distance;
        }

        internal static int Map_ConvertDistanceToScreen(IntPtr mapHandle, double mapDistance)
        {
            return Map_ConvertDistanceToScreen(mapHandle, ref mapDistance);
        }

        internal static Envelope Map_GetCurrentExtent(IntPtr mapHandle)
        {
            Envelope extent = new Envelope();
            Map_QueryCurrentExtent(mapHandle, extent);
            return extent;
        }

        #endregion

        #region Entry points declared nowhere else

        [DllImport(c_mobileCoreDllName, EntryPoint = "AnnotationTextPaintOpSchema_GetFaceName")]
        private static extern IntPtr AnnotationTextPaintOpSchema_GetFaceNameIntPtr(IntPtr paintOpHandle);

        internal static string AnnotationTextPaintOpSchema_GetFaceName(IntPtr paintOpHandle)
        {
            return Marshal.PtrToStringUni(AnnotationTextPaintOpSchema_GetFaceNameIntPtr(paintOpHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern float AnnotationTextPaintOpSchema_GetFontSize(IntPtr paintOpHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void AnnotationTextPaintOpSchema_QueryFontFlags(IntPtr paintOpHandle, [MarshalAs(UnmanagedType.U1)] ref bool bold, [MarshalAs(UnmanagedType.U1)] ref bool italic, [MarshalAs(UnmanagedType.U1)] ref bool underline, [MarshalAs(UnmanagedType.U1)] ref bool strikeout);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int ClassBreaksRendererSchema_GetBreakCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int ClassBreaksRendererSchema_GetFieldID(IntPtr rendererSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void ClassBreaksRendererSchema_GetMinBreakValue(IntPtr rendererSchemaHandle, ref double minBreakValue);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void ClassBreaksRendererSchema_QueryBreakValues(IntPtr nativeHandle, double[] breaks);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr CodedDomainSchema_GetCodedValueSchema(IntPtr hndCodedDomainSchema, int i);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int CodedDomainSchema_GetCodedValueSchemaCount(IntPtr hndCodedDomainSchema);

        [DllImport(c_mobileCoreDllName, EntryPoint = "CodedValueSchema_GetLabel")]
        private static extern IntPtr CodedValueSchema_GetLabelIntPtr(IntPtr hndCodedValueSchema);

        internal static string CodedValueSchema_GetLabel(IntPtr hndCodedValueSchema)
        {
            return Marshal.PtrToStringUni(CodedValueSchema_GetLabelIntPtr(hndCodedValueSchema));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern void CodedValueSchema_Release(IntPtr handle);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern long ComputeChecksum([MarshalAs(UnmanagedType.LPWStr)] string toLower);

        [DllImport(c_mobileCoreDllName, EntryPoint = "DomainSchema_GetName")]
        private static extern IntPtr DomainSchema_GetNameIntPtr(IntPtr domainSchemaHandle);

        internal static string DomainSchema_GetName(IntPtr domainSchemaHandle)
        {
            return Marshal.PtrToStringUni(DomainSchema_GetNameIntPtr(domainSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern DomainType DomainSchema_GetType(IntPtr domainSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int ExtentList_GetCount(IntPtr handle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void ExtentList_QueryExtent(IntPtr handle, int i, [In, Out] Envelope extent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void ExtentList_Release(IntPtr handle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_CancelEditsAndRemoveFeatures(IntPtr nativeHandle, [In, Out] Envelope updatedExtent, int[] featuresToDelete, int featuresToDeleteCount);

        [DllImport(c_mobileCoreDllName)]
        internal static extern FidListHandle FeatureSource_CancelFeatureUpdates(IntPtr nativeHandle, [In, Out] Envelope envelope, int[] fids, int fidCount);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_CommitAttachments(IntPtr nativeHandle, int[] attachmentAidArray, int[] attachmentFidArray, int numberOfAttachmentsAdded);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_CommitFeatures(IntPtr nativeHandle, int[] oldFids, int[] newFids, int oldFidsCount);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSource_CreateAttachmentReader(IntPtr nativeHandle, int editState, int[] fidArray, int fidArrayCount);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSource_CreateFeatureWriter(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_CreateIndex(IntPtr nativeHandle, [MarshalAs(UnmanagedType.LPWStr)] string indexName, [MarshalAs(UnmanagedType.LPWStr)] string columnNames);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_DeleteFeatures(IntPtr nativeHandle, [In, Out] Envelope envelope, int[] fids, int fidsCount);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern void FeatureSource_DropIndex(IntPtr nativeHandle, [MarshalAs(UnmanagedType.LPWStr)] string indexName);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_GetAllowDuplicateLabels(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSource_GetAttachmentFeatureIDFieldIndex(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSource_GetAttachmentFieldCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSource_GetAttachmentIDFieldIndex(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSource_GetCurrentFeatureAsMutable(IntPtr nativeHandle, int fid);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSource_GetFeatureCount(IntPtr nativeHandle, EditState current);

        [DllImport(c_mobileCoreDllName)]
        internal static extern EditState FeatureSource_GetFeatureEditState(IntPtr nativeHandle, int fid);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSource_GetID(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSource_GetMissingDataAreas(IntPtr nativeHandle, [In, Out] Envelope extent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSource_GetNewFeatureID(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSource_GetOriginalFeature(IntPtr nativeHandle, int fid);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSource_GetVersionName")]
        private static extern IntPtr FeatureSource_GetVersionNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSource_GetVersionName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSource_GetVersionNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_HasAttachments(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_HasEdits(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_IsDataCached(IntPtr nativeHandle, [In, Out] Envelope extent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_MarkAsCached(IntPtr nativeHandle, [In, Out] Envelope _extent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSource_QueryIndexes(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_QueryRecommendedSwatchSize(IntPtr nativeHandle, ref Size result);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSource_RemoveAttachments(IntPtr nativeHandle, int[] deleteAidArray, int numberOfDeleteEdits);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern FidListHandle FeatureSource_RemoveOriginalFeatures(IntPtr nativeHandle, [In, Out] Envelope extent, [MarshalAs(UnmanagedType.LPWStr)] string whereClause, int[] fids, int numFids, [MarshalAs(UnmanagedType.U1)] bool intersectingFeatures);

        [DllImport(c_mobileCoreDllName)]
        internal static extern TransactionErrors FeatureSource_SaveModifiedFeature(IntPtr nativeHandle, IntPtr modifiedFeatureHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern TransactionErrors FeatureSource_SaveNewFeature(IntPtr nativeHandle, IntPtr newFeatureHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern TransactionErrors FeatureSource_SaveOriginalFeature(IntPtr nativeHandle, IntPtr originalFeatureHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_SetAllowDuplicateLabels(IntPtr nativeHandle, [MarshalAs(UnmanagedType.U1)] bool p1);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_SetMetaData(IntPtr nativeHandle, byte[] metadata, int metadataCount);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern void FeatureSource_SetVersionName(IntPtr nativeHandle, [MarshalAs(UnmanagedType.LPWStr)] string p1);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_StoreBlob(IntPtr nativeHandle, ref long blobHandle, byte[] blob, int blobCount);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSource_SynchronizeServerFeatures(IntPtr nativeHandle, ref int[] _addedFids, ref int[] _updatedFids, ref int[] _removedFids, ref int[] deletedApplyOnEditsFids, byte[] byteArr, int start);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetDefinitionExpression")]
        private static extern IntPtr FeatureSourceSchema_GetDefinitionExpressionIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetDefinitionExpression(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetDefinitionExpressionIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetDisplayFieldName")]
        private static extern IntPtr FeatureSourceSchema_GetDisplayFieldNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetDisplayFieldName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetDisplayFieldNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern EditingType FeatureSourceSchema_GetEditingType(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetFeatureClassName")]
        private static extern IntPtr FeatureSourceSchema_GetFeatureClassNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetFeatureClassName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetFeatureClassNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetFeatureIDFieldName")]
        private static extern IntPtr FeatureSourceSchema_GetFeatureIDFieldNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetFeatureIDFieldName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetFeatureIDFieldNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSourceSchema_GetFieldSchema(IntPtr nativeHandle, int ordinal);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSourceSchema_GetFieldSchemaCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetGeometryFieldName")]
        private static extern IntPtr FeatureSourceSchema_GetGeometryFieldNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetGeometryFieldName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetGeometryFieldNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern GeometryType FeatureSourceSchema_GetGeometryType(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetGlobalIDFieldName")]
        private static extern IntPtr FeatureSourceSchema_GetGlobalIDFieldNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetGlobalIDFieldName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetGlobalIDFieldNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSourceSchema_GetIsVersioned(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSourceSchema_GetLabelGroupSchema(IntPtr nativeHandle, int iGroup);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSourceSchema_GetLabelGroupSchemaCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern LayerType FeatureSourceSchema_GetLayerType(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSourceSchema_GetName")]
        private static extern IntPtr FeatureSourceSchema_GetNameIntPtr(IntPtr nativeHandle);

        internal static string FeatureSourceSchema_GetName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(FeatureSourceSchema_GetNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSourceSchema_GetRendererSchema(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSourceSchema_GetSubtypeFieldIndex(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FeatureSourceSchema_GetSubtypeSchema(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern short FeatureSourceSchema_GetTransparency(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FeatureSourceSchema_GetVisibility(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FeatureSourceSchema_GetWorkspaceID(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSourceSchema_QueryExtent(IntPtr nativeHandle, [In, Out] Envelope _fullExtent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSourceSchema_QueryMaximumScale(IntPtr nativeHandle, ref double maxScale);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSourceSchema_QueryMinimumScale(IntPtr nativeHandle, ref double minScale);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FeatureSourceSchema_Release(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FieldSchema_GetAlias")]
        private static extern IntPtr FieldSchema_GetAliasIntPtr(IntPtr _fieldSchemaHandle);

        internal static string FieldSchema_GetAlias(IntPtr _fieldSchemaHandle)
        {
            return Marshal.PtrToStringUni(FieldSchema_GetAliasIntPtr(_fieldSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "FieldSchema_GetClientName")]
        private static extern IntPtr FieldSchema_GetClientNameIntPtr(IntPtr _fieldSchemaHandle);

        internal static string FieldSchema_GetClientName(IntPtr _fieldSchemaHandle)
        {
            return Marshal.PtrToStringUni(FieldSchema_GetClientNameIntPtr(_fieldSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr FieldSchema_GetDomainSchema(IntPtr _fieldSchemaHandle, int i);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int FieldSchema_GetMaxLength(IntPtr _fieldSchemaHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "FieldSchema_GetName")]
        private static extern IntPtr FieldSchema_GetNameIntPtr(IntPtr _fieldSchemaHandle);

        internal static string FieldSchema_GetName(IntPtr _fieldSchemaHandle)
        {
            return Marshal.PtrToStringUni(FieldSchema_GetNameIntPtr(_fieldSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern NativeFieldType FieldSchema_GetNativeType(IntPtr _fieldSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FieldSchema_IsEditable(IntPtr _fieldSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool FieldSchema_IsNullable(IntPtr _fieldSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void FieldSchema_Release(IntPtr handle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "GeoTransformationSchema_GetName")]
        private static extern IntPtr GeoTransformationSchema_GetNameIntPtr(IntPtr geoTransformSchemaHandle);

        internal static string GeoTransformationSchema_GetName(IntPtr geoTransformSchemaHandle)
        {
            return Marshal.PtrToStringUni(GeoTransformationSchema_GetNameIntPtr(geoTransformSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern void GeoTransformationSchema_QueryInfo(IntPtr geoTransformSchemaHandle, ref GeoTransformationType gtType, [MarshalAs(UnmanagedType.U1)] ref bool reversible, ref int parameterCount);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void GeoTransformationSchema_QueryParameters(IntPtr geoTransformSchemaHandle, double[] parameterValues);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void GeoTransformationSchema_Release(IntPtr geoTransformSchemaHandle);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern ulong GetDriveFreeBytes([MarshalAs(UnmanagedType.LPWStr)] string p0);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr GetLocationSearchForMap(IntPtr _streetMapNativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr GetLocatorsForMap(IntPtr _streetMapNativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr GroupMapLayer_CreateFromMobileCache(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr GroupMapLayer_GetMapLayer(IntPtr nativeHandle, int layerIndex);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int GroupMapLayer_GetMapLayerCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "LabelGroupSchema_GetName")]
        private static extern IntPtr LabelGroupSchema_GetNameIntPtr(IntPtr labelGroupSchemaHandle);

        internal static string LabelGroupSchema_GetName(IntPtr labelGroupSchemaHandle)
        {
            return Marshal.PtrToStringUni(LabelGroupSchema_GetNameIntPtr(labelGroupSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool Map_FetchOffscreenImage(IntPtr nativeMap, IntPtr scan0, int stride, int width, int height, [MarshalAs(UnmanagedType.U1)] bool includeGraphicLayers);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_FullRedraw(IntPtr nativeMapHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern double Map_GetScale(IntPtr nativeMapHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_RedrawForMapLayerChanged(IntPtr nativeMapHandle, int changedLayer);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_RedrawMapGraphicLayers(IntPtr nativeMapHandle, Rectangle extent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_ReplaceOffscreenImage(IntPtr nativeMap, IntPtr scan0, int stride, int width, int height, int transparency);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_SetAntialiasingFactor(IntPtr nativeMapHandle, AntiAliasingOption none);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_SetPanMode(IntPtr nativeMapHandle, [MarshalAs(UnmanagedType.U1)] bool p1);

        [DllImport(c_mobileCoreDllName, EntryPoint = "MapLayer_GetDisplayExpression")]
        private static extern IntPtr MapLayer_GetDisplayExpressionIntPtr(IntPtr nativeHandle);

        internal static string MapLayer_GetDisplayExpression(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(MapLayer_GetDisplayExpressionIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern double MapLayer_GetMaxScale(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern double MapLayer_GetMinScale(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MobileCache_GetFeatureSource(IntPtr nativeHandle, int index);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int MobileCache_GetFeatureSourceCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MobileCache_GetSchema(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MobileCache_Release(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MobileCache_SetAttributeData(IntPtr featureSourceSyncHanlde, byte[] data, int dataCount, ref long attributeKey);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MobileCache_SetImageMarkerBitmap(IntPtr paintopSchemaHanlde, IntPtr scan0, Size size, int stride, int transColor);

        [DllImport(c_mobileCoreDllName)]
        internal static extern long MobileCacheSchema_GetChecksum(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "MobileCacheSchema_GetCoordinateSystem")]
        private static extern IntPtr MobileCacheSchema_GetCoordinateSystemIntPtr(IntPtr nativeHandle);

        internal static string MobileCacheSchema_GetCoordinateSystem(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(MobileCacheSchema_GetCoordinateSystemIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern int MobileCacheSchema_GetFeatureSourceCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int MobileCacheSchema_GetGeoTransformationCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MobileCacheSchema_GetGeoTransformationSchema(IntPtr nativeHandle, int p1);

        [DllImport(c_mobileCoreDllName, EntryPoint = "MobileCacheSchema_GetMapName")]
        private static extern IntPtr MobileCacheSchema_GetMapNameIntPtr(IntPtr nativeHandle);

        internal static string MobileCacheSchema_GetMapName(IntPtr nativeHandle)
        {
            return Marshal.PtrToStringUni(MobileCacheSchema_GetMapNameIntPtr(nativeHandle));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern double MobileCacheSchema_GetScaleFactor(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern CacheVersion MobileCacheSchema_GetVersion(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int MobileCacheSchema_GetWorkspaceCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MobileCacheSchema_QueryFullExtent(IntPtr nativeHandle, [In, Out] Envelope _fullExtent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MobileCacheSchema_QueryInitialExtent(IntPtr nativeHandle, [In, Out] Envelope _initialExtent);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void MobileCacheSchema_Release(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern PaintOpType PaintOpSchema_GetType(IntPtr paintOpHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern float PolylinePaintOpSchema_GetPenSize(IntPtr paintOpHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "RendererSchema_GetSymbolLabel")]
        private static extern IntPtr RendererSchema_GetSymbolLabelIntPtr(IntPtr nativeHandle, int iRendererSymbol);

        internal static string RendererSchema_GetSymbolLabel(IntPtr nativeHandle, int iRendererSymbol)
        {
            return Marshal.PtrToStringUni(RendererSchema_GetSymbolLabelIntPtr(nativeHandle, iRendererSymbol));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr RendererSchema_GetSymbolSchema(IntPtr nativeHandle, int iRendererSymbol);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int RendererSchema_GetSymbolSchemaCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern RendererType RendererSchema_GetType(IntPtr hndRendererSchema);

        [DllImport(c_mobileCoreDllName, EntryPoint = "StringVector_GeteValue")]
        private static extern IntPtr StringVector_GeteValueIntPtr(IntPtr handle, int i);

        internal static string StringVector_GeteValue(IntPtr handle, int i)
        {
            return Marshal.PtrToStringUni(StringVector_GeteValueIntPtr(handle, i));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern void StringVector_Release(IntPtr handle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr SubtypeSchema_GetCodedDomainSchema(IntPtr hndSubtypeSchema);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void SubtypeSchema_Release(IntPtr hndSubtypeSchema);

        [DllImport(c_mobileCoreDllName)]
        internal static extern void SupportPartialRedraw(IntPtr _nativeHandle, [MarshalAs(UnmanagedType.U1)] bool supportPartialRedraw);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int SymbolSchema_GetPaintOpCount(IntPtr symbolHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr SymbolSchema_GetPaintOpSchema(IntPtr symbolHandle, int i);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int UniqueValueRendererSchema_GetDefaultSymbolSchemaIndex(IntPtr rendererSchemaHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int UniqueValueRendererSchema_GetFieldCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "UniqueValueRendererSchema_GetFieldDelimiter")]
        private static extern IntPtr UniqueValueRendererSchema_GetFieldDelimiterIntPtr(IntPtr rendererSchemaHandle);

        internal static string UniqueValueRendererSchema_GetFieldDelimiter(IntPtr rendererSchemaHandle)
        {
            return Marshal.PtrToStringUni(UniqueValueRendererSchema_GetFieldDelimiterIntPtr(rendererSchemaHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "UniqueValueRendererSchema_GetFieldName")]
        private static extern IntPtr UniqueValueRendererSchema_GetFieldNameIntPtr(IntPtr nativeHandle, int x);

        internal static string UniqueValueRendererSchema_GetFieldName(IntPtr nativeHandle, int x)
        {
            return Marshal.PtrToStringUni(UniqueValueRendererSchema_GetFieldNameIntPtr(nativeHandle, x));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern int UniqueValueRendererSchema_GetSymbolIndex(IntPtr nativeHandle, int i);

        [DllImport(c_mobileCoreDllName, EntryPoint = "UniqueValueRendererSchema_GetSymbolKey")]
        private static extern IntPtr UniqueValueRendererSchema_GetSymbolKeyIntPtr(IntPtr nativeHandle, int i);

        internal static string UniqueValueRendererSchema_GetSymbolKey(IntPtr nativeHandle, int i)
        {
            return Marshal.PtrToStringUni(UniqueValueRendererSchema_GetSymbolKeyIntPtr(nativeHandle, i));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern int UniqueValueRendererSchema_GetSymbolKeySymbolIndexPairCount(IntPtr nativeHandle);

        [DllImport(c_mobileCoreDllName)]
        internal static extern int StringVector_GeteCount(IntPtr handle);

        [DllImport(c_mobileCoreDllName, EntryPoint = "AnnotationTextPaintOpSchema_GetTextColor")]
        private static extern int AnnotationTextPaintOpSchema_GetTextColorArgb(IntPtr paintOpHandle);

        internal static Color AnnotationTextPaintOpSchema_GetTextColor(IntPtr paintOpHandle)
        {
            return Color.FromArgb(AnnotationTextPaintOpSchema_GetTextColorArgb(paintOpHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "PolygonPaintOpSchema_GetFillColor")]
        private static extern int PolygonPaintOpSchema_GetFillColorArgb(IntPtr paintOpHandle);

        internal static Color PolygonPaintOpSchema_GetFillColor(IntPtr paintOpHandle)
        {
            return Color.FromArgb(PolygonPaintOpSchema_GetFillColorArgb(paintOpHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "PolylinePaintOpSchema_GetLineColor")]
        private static extern int PolylinePaintOpSchema_GetLineColorArgb(IntPtr paintOpHandle);

        internal static Color PolylinePaintOpSchema_GetLineColor(IntPtr paintOpHandle)
        {
            return Color.FromArgb(PolylinePaintOpSchema_GetLineColorArgb(paintOpHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "MobileCacheSchema_GetBackgroundColor")]
        private static extern int MobileCacheSchema_GetBackgroundColorArgb(IntPtr schemaHandle);

        internal static Color MobileCacheSchema_GetBackgroundColor(IntPtr schemaHandle)
        {
            return Color.FromArgb(MobileCacheSchema_GetBackgroundColorArgb(schemaHandle));
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "CodedValueSchema_GetCode")]
        private static extern IntPtr CodedValueSchema_GetCodeIntPtr(IntPtr codedValueSchemaHandle);

        internal static object CodedValueSchema_GetCode(IntPtr codedValueSchemaHandle)
        {
            using (AttributeHandle attributeHandle = (AttributeHandle)CodedValueSchema_GetCodeIntPtr(codedValueSchemaHandle))
            {
                return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
            }
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "FieldSchema_GetDefaultValue")]
        private static extern IntPtr FieldSchema_GetDefaultValueIntPtr(IntPtr fieldSchemaHandle, int subtypeCode);

        internal static object FieldSchema_GetDefaultValue(IntPtr fieldSchemaHandle, int subtypeCode)
        {
            using (AttributeHandle attributeHandle = (AttributeHandle)FieldSchema_GetDefaultValueIntPtr(fieldSchemaHandle, subtypeCode))
            {
                return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
            }
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "RangeDomainSchema_GetMinValue")]
        private static extern IntPtr RangeDomainSchema_GetMinValueIntPtr(IntPtr domainSchemaHandle);

        internal static object RangeDomainSchema_GetMinValue(IntPtr domainSchemaHandle)
        {
            using (AttributeHandle attributeHandle = (AttributeHandle)RangeDomainSchema_GetMinValueIntPtr(domainSchemaHandle))
            {
                return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
            }
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "RangeDomainSchema_GetMaxValue")]
        private static extern IntPtr RangeDomainSchema_GetMaxValueIntPtr(IntPtr domainSchemaHandle);

        internal static object RangeDomainSchema_GetMaxValue(IntPtr domainSchemaHandle)
        {
            using (AttributeHandle attributeHandle = (AttributeHandle)RangeDomainSchema_GetMaxValueIntPtr(domainSchemaHandle))
            {
                return ConvertAttributeToObject(attributeHandle, IntPtr.Zero);
            }
        }

        [DllImport(c_mobileCoreDllName, EntryPoint = "FeatureSource_GetAttachmentFieldName")]
        private static extern IntPtr FeatureSource_GetAttachmentFieldNameIntPtr(IntPtr featureSourceHandle, int index);

        internal static string FeatureSource_GetAttachmentFieldName(IntPtr featureSourceHandle, int index)
        {
            return Marshal.PtrToStringUni(FeatureSource_GetAttachmentFieldNameIntPtr(featureSourceHandle, index));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MobileCacheSchema_GetFeatureSourceSchema(IntPtr schemaHandle, int index);

        [DllImport(c_mobileCoreDllName)]
        internal static extern IntPtr MobileCacheSchema_GetWorkspace(IntPtr schemaHandle, int index);

        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        private static extern void FeatureSource_DrawSwatch(IntPtr featureSourceHandle, int index, IntPtr bits, int stride, Size size, int backgroundArgb, [MarshalAs(UnmanagedType.U1)] bool useAntialiasing);

        /// <summary>
        /// The legend swatch of the symbol at the index, drawn on the background color.
        /// </summary>
        internal static Bitmap FeatureSource_GetSwatch(IntPtr featureSourceHandle, int index, Size size, Color backgroundColor, bool useAntialiasing)
        {
            Bitmap bitmap = new Bitmap(size.Width, size.Height, PixelFormat.Format32bppArgb);
            BitmapData data = bitmap.LockBits(new Rectangle(Point.Empty, size), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            try
            {
                FeatureSource_DrawSwatch(featureSourceHandle, index, data.Scan0, data.Stride, size, backgroundColor.ToArgb(), useAntialiasing);
            }
            finally
            {
                bitmap.UnlockBits(data);
            }
            return bitmap;
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern Rectangle Map_GetRectangle(IntPtr mapHandle);

        /// <summary>
        /// The map's current image as a bitmap of the map's size.
        /// </summary>
        internal static Bitmap Map_CopyOffscreenImage(IntPtr mapHandle)
        {
            Rectangle rect = Map_GetRectangle(mapHandle);
            if (rect.Width <= 0 || rect.Height <= 0)
            {
                return null;
            }
            Bitmap bitmap = new Bitmap(rect.Width, rect.Height, PixelFormat.Format32bppArgb);
            BitmapData data = bitmap.LockBits(new Rectangle(0, 0, rect.Width, rect.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
            try
            {
                Point origin = Point.Empty;
                Map_CopyOffscreenImage(mapHandle, data.Scan0, data.Stride, ref origin, new CoreEnvelope(0, 0, rect.Width, rect.Height));
            }
            finally
            {
                bitmap.UnlockBits(data);
            }
            return bitmap;
        }

        /// <summary>
        /// The WPF map's form: the image goes into a back buffer, the uncovered area filled with
        /// the background color (ARGB).
        /// </summary>
        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_CopyOffscreenImage(IntPtr mapHandle, IntPtr buffer, int stride, int backgroundArgb, CoreEnvelope rect, [MarshalAs(UnmanagedType.U1)] bool useRotation);

        [DllImport(c_mobileCoreDllName, EntryPoint = "Map_Create")]
        private static extern IntPtr Map_CreateIntPtr(IntPtr renderProgressCallback, IntPtr graphicLayersCallback);

        /// <summary>
        /// The map of the 10.x map controls. The caller keeps the delegates alive while the map lives.
        /// </summary>
        internal static IntPtr Map_Create(MapRenderProgressCallback renderProgress, MapRenderingGraphicLayersCallback renderingGraphicLayers)
        {
            return Map_CreateIntPtr(Marshal.GetFunctionPointerForDelegate(renderProgress), Marshal.GetFunctionPointerForDelegate(renderingGraphicLayers));
        }

        [DllImport(c_mobileCoreDllName)]
        internal static extern void Map_SetBackgroundColor(IntPtr mapHandle, CoreColor color, [MarshalAs(UnmanagedType.U1)] bool redraw);

        [DllImport(c_mobileCoreDllName)]
        private static extern int Map_GetRedrawRectangleCount(IntPtr mapHandle);

        [DllImport(c_mobileCoreDllName)]
        private static extern void Map_QueryRedrawRectangle(IntPtr mapHandle, int index, [In, Out] CoreRectangle rectangle);

        /// <summary>
        /// The areas of the map that are to be drawn again.
        /// </summary>
        internal static CoreRectangle[] Map_GetRedrawRectangles(IntPtr mapHandle)
        {
            int count = Map_GetRedrawRectangleCount(mapHandle);
            CoreRectangle[] rectangles = new CoreRectangle[count];
            for (int i = 0; i < count; i++)
            {
                rectangles[i] = new CoreRectangle();
                Map_QueryRedrawRectangle(mapHandle, i, rectangles[i]);
            }
            return rectangles;
        }

        internal static Envelope Map_GetRotatedExtent(IntPtr mapHandle)
        {
            Envelope extent = new Envelope();
            Map_QueryRotatedExtent(mapHandle, extent);
            return extent;
        }

        /// <summary>
        /// Whether the layer has data in the extent; a feature layer has no tile levels, so level 0.
        /// </summary>
        internal static bool MapLayer_Intersects(IntPtr mapLayerHandle, Envelope extent)
        {
            return MapLayer_Intersects(mapLayerHandle, extent, 0);
        }

        /// <summary>
        /// A cache of the 10.x cache model, which deletes attachment files itself.
        /// </summary>
        internal static IntPtr MobileCache_Create()
        {
            return MobileCache_Create((AttachmentDeleteHandler)null);
        }

        /// <summary>
        /// The 10.x cache model keeps its data in SQL storage.
        /// </summary>
        internal static OpenResult MobileCache_Open(IntPtr mobileCacheHandle, string storagePath)
        {
            return MobileCache_Open(mobileCacheHandle, storagePath, true);
        }

        /// <summary>
        /// An external map layer not yet in a map; the map is given when the layer is added.
        /// </summary>
        internal static MapLayerHandle ExternalMapLayer_Create(DrawCallback drawHandler)
        {
            return (MapLayerHandle)ExternalMapLayer_CreateIntPtr(IntPtr.Zero, Marshal.GetFunctionPointerForDelegate(drawHandler));
        }

        internal static MapLayerHandle ColorizingMapLayer_Create(CoreColor color)
        {
            return (MapLayerHandle)ColorizingMapLayer_CreateIntPtr(IntPtr.Zero, color);
        }

        /// <summary>
        /// A geometry made outside any cache.
        /// </summary>
        internal static GeometryHandle Geometry_Create(GeometryType type, int[] parts, int partCount, double[] xyCoordinates, int coordCount)
        {
            return Geometry_Create(IntPtr.Zero, type, parts, partCount, xyCoordinates, coordCount);
        }

        internal static void Geometry_QueryPoints(IntPtr geometryHandle, double[] points)
        {
            Geometry_QueryPoints(geometryHandle, points, IntPtr.Zero);
        }

        [DllImport(c_mobileCoreDllName)]
        private static extern int LoadFeatureSourceMetaDataSize(IntPtr featureSourceHandle);

        [DllImport(c_mobileCoreDllName)]
        private static extern void LoadFeatureSourceMetaDataBytes(IntPtr featureSourceHandle, [Out] byte[] buffer, int size);

        /// <summary>
        /// The metadata stored with the feature source (the replica description).
        /// </summary>
        internal static byte[] LoadFeatureSourceMetaDataData(IntPtr featureSourceHandle)
        {
            int size = LoadFeatureSourceMetaDataSize(featureSourceHandle);
            byte[] buffer = new byte[Math.Max(0, size)];
            if (size > 0)
            {
                LoadFeatureSourceMetaDataBytes(featureSourceHandle, buffer, size);
            }
            return buffer;
        }


        #region Callbacks of the feature service import

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        internal delegate void FromBase64DecoderCallback(IntPtr featureSourceSyncHandle, [MarshalAs(UnmanagedType.LPWStr)] string base64Data, ref long attributeKey);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void UtcToDateTimeCallback(long utcValue, ref double convertedValue);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        internal delegate void BitmapDecoderCallback(IntPtr paintOpSchemaHandle, [MarshalAs(UnmanagedType.LPWStr)] string base64Data);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        internal delegate void AttachmentAddedCallback([MarshalAs(UnmanagedType.LPWStr)] string attachmentUrl, [MarshalAs(UnmanagedType.LPWStr)] string attachmentGlobalId, int attachmentId, [MarshalAs(UnmanagedType.LPWStr)] string featureSourceName, int featureId, [MarshalAs(UnmanagedType.LPWStr)] string name);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        internal delegate void ReplicaInfoChangedCallback([MarshalAs(UnmanagedType.LPWStr)] string replicaData);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet = CharSet.Unicode)]
        internal delegate void ImportProgressCallback(int featureSourceId, int featureId, int operationType, int syncDirection, int errorCode, [MarshalAs(UnmanagedType.LPWStr)] string error, [MarshalAs(UnmanagedType.U1)] bool isAttachment);

        /// <summary>
        /// Creates the schema of a cache from the layer descriptions of a feature service.
        /// </summary>
        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        internal static extern void MobileCache_CreateSchema([MarshalAs(UnmanagedType.LPWStr)] string storagePath, [In, Out] Envelope extent, [In, Out] Envelope maximumExtent, [MarshalAs(UnmanagedType.LPWStr)] string layersFile, [MarshalAs(UnmanagedType.LPWStr)] string coordinateSystem, int unitFactoryCode, int[] layerIds, int layerCount, FromBase64DecoderCallback fromBase64Decoder, UtcToDateTimeCallback utcToDateTime, BitmapDecoderCallback bitmapDecoder, ImportProgressCallback importProgress);

        /// <summary>
        /// Imports the features of a feature service's JSON answer into the cache.
        /// </summary>
        [DllImport(c_mobileCoreDllName, CharSet = CharSet.Unicode)]
        [return: MarshalAs(UnmanagedType.U1)]
        internal static extern bool MobileCache_ImportFromJson(IntPtr mobileCacheHandle, [MarshalAs(UnmanagedType.LPWStr)] string importFile, int[] layerIds, int layerCount, FromBase64DecoderCallback fromBase64Decoder, UtcToDateTimeCallback utcToDateTime, AttachmentAddedCallback attachmentAdded, ReplicaInfoChangedCallback replicaInfoChanged, ImportProgressCallback importProgress);

        #endregion
        #endregion
    }
}
