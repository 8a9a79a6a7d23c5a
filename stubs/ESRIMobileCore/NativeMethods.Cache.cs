// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// the cache engine's entry points, for the 9.3 classes (MobileServices: cache, layer, feature
// layer) and the 10.x ones (FeatureCaching: cache, schema, feature source), over CoreCache and
// CoreLayer.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using LayerEditState = ESRI.ArcGIS.Mobile.MobileServices.EditState;
using ImplementedVersion = ESRI.ArcGIS.Mobile.MobileServices.CacheVersion;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile
{
    internal static partial class NativeMethods
    {
        #region Cache

        internal static ImplementedVersion GetMinimumImplementedVersion()
        {
            return ImplementedVersion.Version930;
        }

        internal static ImplementedVersion GetMaximumImplementedVersion()
        {
            return ImplementedVersion.Version100;
        }

        internal static IntPtr MobileCache_Create(AttachmentDeleteHandler attachmentDeleteHandler)
        {
            return CoreHandles.New(new CoreCache(attachmentDeleteHandler));
        }

        internal static IntPtr MobileCache_Create()
        {
            return MobileCache_Create(null);
        }

        private static CoreCache CacheOf(IntPtr handle)
        {
            return CoreHandles.Of<CoreCache>(handle);
        }

        /// <summary>
        /// Writes a new cache at the path from the schema the server sent.
        /// </summary>
        internal static bool MobileCache_Initialize(IntPtr handle, string storagePath, byte[] data, int size)
        {
            byte[] schemaData = new byte[Math.Min(size, data.Length)];
            Array.Copy(data, schemaData, schemaData.Length);
            try
            {
                CacheOf(handle).Initialize(storagePath, CacheSchema.Parse(schemaData));
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The cache keeps its data in SQLite whichever storage is asked for.
        /// </summary>
        internal static OpenResult MobileCache_Open(IntPtr handle, string storagePath, bool useSQLStorage)
        {
            return CacheOf(handle).Open(storagePath);
        }

        internal static OpenResult MobileCache_Open(IntPtr mobileCacheHandle, string storagePath)
        {
            return CacheOf(mobileCacheHandle).Open(storagePath);
        }

        internal static void MobileCache_Flush(IntPtr handle)
        {
        }

        internal static void MobileCache_Close(IntPtr handle)
        {
            CacheOf(handle).Close();
        }

        internal static void MobileCache_Delete(IntPtr handle)
        {
            CoreCache cache = CoreHandles.Get<CoreCache>(handle);
            if (cache != null)
            {
                cache.Close();
            }
            CoreHandles.Release(handle);
        }

        internal static void MobileCache_Release(IntPtr nativeHandle)
        {
            MobileCache_Delete(nativeHandle);
        }

        internal static bool MobileCache_IsEmpty(IntPtr handle)
        {
            return CacheOf(handle).IsEmpty;
        }

        internal static uint MobileCache_GetChecksum(IntPtr handle)
        {
            return unchecked((uint)CacheOf(handle).Schema.Checksum);
        }

        internal static int MobileCache_GetSchemaVersion(IntPtr handle)
        {
            return CacheOf(handle).Schema.Version;
        }

        internal static string MobileCache_GetCoordinateSystem(IntPtr handle)
        {
            return CacheOf(handle).Schema.CoordinateSystem;
        }

        internal static string MobileCache_GetMapName(IntPtr handle)
        {
            return CacheOf(handle).Schema.MapName;
        }

        internal static void MobileCache_QueryDefaultBkColor(IntPtr handle, CoreColor color)
        {
            Color background = Color.FromArgb(CacheOf(handle).Schema.BackgroundColor);
            color.Red = background.R;
            color.Green = background.G;
            color.Blue = background.B;
            color.Alpha = background.A;
            color.Chroma = true;
        }

        internal static void MobileCache_QueryInitialExtent(IntPtr handle, Envelope extent)
        {
            CacheSchema schema = CacheOf(handle).Schema;
            CacheSchema.Copy(schema.InitialExtent ?? schema.FullExtent, extent);
        }

        internal static void MobileCache_QueryFullExtent(IntPtr handle, Envelope extent)
        {
            CacheSchema.Copy(CacheOf(handle).Schema.FullExtent, extent);
        }

        internal static void MobileCache_QueryXOrigin(IntPtr handle, ref double xOrigin)
        {
            xOrigin = CacheOf(handle).Schema.XOrigin;
        }

        internal static void MobileCache_QueryYOrigin(IntPtr handle, ref double yOrigin)
        {
            yOrigin = CacheOf(handle).Schema.YOrigin;
        }

        internal static void MobileCache_QueryXYScaleFactor(IntPtr handle, ref double scale)
        {
            scale = CacheOf(handle).Schema.XYScale;
        }

        internal static int MobileCache_GetWorkspaceCount(IntPtr handle)
        {
            return CacheOf(handle).Schema.Workspaces.Count;
        }

        internal static IntPtr MobileCache_GetWorkspace(IntPtr handle, int index)
        {
            return CoreHandles.New(CacheOf(handle).Schema.Workspaces[index]);
        }

        internal static int MobileCache_GetGeoTransformationCount(IntPtr handle)
        {
            return CacheOf(handle).Schema.GeoTransformations.Count;
        }

        internal static IntPtr MobileCache_GetGeoTransformation(IntPtr handle, int index)
        {
            return CoreHandles.New(CacheOf(handle).Schema.GeoTransformations[index]);
        }

        internal static int MobileCache_GetLayerCount(IntPtr handle)
        {
            return CacheOf(handle).Layers.Count;
        }

        internal static IntPtr MobileCache_GetLayer(IntPtr handle, int index)
        {
            return CoreHandles.New(CacheOf(handle).Layers[index]);
        }

        internal static int MobileCache_GetFeatureSourceCount(IntPtr nativeHandle)
        {
            return CacheOf(nativeHandle).Layers.Count;
        }

        internal static IntPtr MobileCache_GetFeatureSource(IntPtr nativeHandle, int index)
        {
            return CoreHandles.New(CacheOf(nativeHandle).Layers[index]);
        }

        internal static IntPtr MobileCache_GetSchema(IntPtr nativeHandle)
        {
            CoreCache cache = CoreHandles.Get<CoreCache>(nativeHandle);
            return cache == null || cache.Schema == null ? IntPtr.Zero : CoreHandles.New(cache.Schema);
        }

        /// <summary>
        /// A checksum of a text (the device and the path of a replica), the same on every run.
        /// </summary>
        internal static long ComputeChecksum(string text)
        {
            long hash = unchecked((long)14695981039346656037UL);
            foreach (byte b in Encoding.UTF8.GetBytes(text ?? string.Empty))
            {
                hash = unchecked((hash ^ b) * 1099511628211L);
            }
            return hash & long.MaxValue;
        }

        #endregion

        #region Cache schema, workspaces, geo transformations

        private static CacheSchema SchemaOf(IntPtr handle)
        {
            return CoreHandles.Of<CacheSchema>(handle);
        }

        internal static void MobileCacheSchema_Release(IntPtr nativeHandle)
        {
            CoreHandles.Release(nativeHandle);
        }

        internal static CacheVersion MobileCacheSchema_GetVersion(IntPtr nativeHandle)
        {
            return (CacheVersion)SchemaOf(nativeHandle).Version;
        }

        internal static long MobileCacheSchema_GetChecksum(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).Checksum;
        }

        internal static string MobileCacheSchema_GetCoordinateSystem(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).CoordinateSystem;
        }

        internal static string MobileCacheSchema_GetMapName(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).MapName;
        }

        internal static double MobileCacheSchema_GetScaleFactor(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).XYScale;
        }

        internal static Color MobileCacheSchema_GetBackgroundColor(IntPtr schemaHandle)
        {
            return Color.FromArgb(SchemaOf(schemaHandle).BackgroundColor);
        }

        internal static void MobileCacheSchema_QueryFullExtent(IntPtr nativeHandle, Envelope extent)
        {
            CacheSchema.Copy(SchemaOf(nativeHandle).FullExtent, extent);
        }

        internal static void MobileCacheSchema_QueryInitialExtent(IntPtr nativeHandle, Envelope extent)
        {
            CacheSchema schema = SchemaOf(nativeHandle);
            CacheSchema.Copy(schema.InitialExtent ?? schema.FullExtent, extent);
        }

        internal static int MobileCacheSchema_GetFeatureSourceCount(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).Layers.Count;
        }

        internal static IntPtr MobileCacheSchema_GetFeatureSourceSchema(IntPtr schemaHandle, int index)
        {
            return CoreHandles.New(SchemaOf(schemaHandle).Layers[index]);
        }

        internal static int MobileCacheSchema_GetWorkspaceCount(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).Workspaces.Count;
        }

        internal static IntPtr MobileCacheSchema_GetWorkspace(IntPtr schemaHandle, int index)
        {
            return CoreHandles.New(SchemaOf(schemaHandle).Workspaces[index]);
        }

        internal static int MobileCacheSchema_GetGeoTransformationCount(IntPtr nativeHandle)
        {
            return SchemaOf(nativeHandle).GeoTransformations.Count;
        }

        internal static IntPtr MobileCacheSchema_GetGeoTransformationSchema(IntPtr nativeHandle, int index)
        {
            return CoreHandles.New(SchemaOf(nativeHandle).GeoTransformations[index]);
        }

        private static WorkspaceSchema WorkspaceOf(IntPtr handle)
        {
            return CoreHandles.Of<WorkspaceSchema>(handle);
        }

        internal static string Workspace_GetName(IntPtr workspaceHandle)
        {
            return WorkspaceOf(workspaceHandle).Name;
        }

        internal static string Workspace_GetVersionName(IntPtr workspaceHandle)
        {
            return WorkspaceOf(workspaceHandle).VersionName;
        }

        internal static string Workspace_GetWorkspaceFactoryId(IntPtr workspaceHandle)
        {
            return WorkspaceOf(workspaceHandle).FactoryId;
        }

        internal static string Workspace_GetConnectionString(IntPtr workspaceHandle)
        {
            return WorkspaceOf(workspaceHandle).ConnectionString;
        }

        internal static int Workspace_GetPropertyCount(IntPtr workspaceHandle)
        {
            return WorkspaceOf(workspaceHandle).Properties.Count;
        }

        internal static string Workspace_GetPropertyName(IntPtr workspaceHandle, int index)
        {
            return WorkspaceOf(workspaceHandle).Properties.Keys.ElementAt(index);
        }

        internal static string Workspace_GetPropertyValue(IntPtr workspaceHandle, int index)
        {
            return WorkspaceOf(workspaceHandle).Properties.Values.ElementAt(index);
        }

        private static GeoTransformationData GeoTransformationOf(IntPtr handle)
        {
            return CoreHandles.Of<GeoTransformationData>(handle);
        }

        internal static string GeoTransformation_GetName(IntPtr handle)
        {
            return GeoTransformationOf(handle).Name;
        }

        internal static void GeoTransformation_QueryInfo(IntPtr handle, ref GeoTransformationType type, ref bool forward, ref int paramCount)
        {
            GeoTransformationData data = GeoTransformationOf(handle);
            type = (GeoTransformationType)data.Type;
            forward = data.Forward;
            paramCount = data.Parameters.Length;
        }

        internal static void GeoTransformation_QueryParameters(IntPtr handle, double[] parameters)
        {
            double[] values = GeoTransformationOf(handle).Parameters;
            Array.Copy(values, parameters, Math.Min(values.Length, parameters.Length));
        }

        internal static string GeoTransformationSchema_GetName(IntPtr geoTransformSchemaHandle)
        {
            return GeoTransformation_GetName(geoTransformSchemaHandle);
        }

        internal static void GeoTransformationSchema_QueryInfo(IntPtr geoTransformSchemaHandle, ref GeoTransformationType gtType, ref bool reversible, ref int parameterCount)
        {
            GeoTransformation_QueryInfo(geoTransformSchemaHandle, ref gtType, ref reversible, ref parameterCount);
        }

        internal static void GeoTransformationSchema_QueryParameters(IntPtr geoTransformSchemaHandle, double[] parameterValues)
        {
            GeoTransformation_QueryParameters(geoTransformSchemaHandle, parameterValues);
        }

        internal static void GeoTransformationSchema_Release(IntPtr geoTransformSchemaHandle)
        {
            CoreHandles.Release(geoTransformSchemaHandle);
        }

        #endregion

        #region Layer schema (9.3 layer, 10.x feature source schema)

        private static LayerSchema LayerSchemaOf(IntPtr handle)
        {
            CoreLayer layer = CoreHandles.Get<CoreLayer>(handle);
            return layer != null ? layer.Schema : CoreHandles.Of<LayerSchema>(handle);
        }

        internal static int Layer_GetID(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).Id;
        }

        internal static int Layer_GetWorkspaceID(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).WorkspaceId;
        }

        internal static string Layer_GetName(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).Name;
        }

        internal static void Layer_QueryExtent(IntPtr layerHandle, Envelope extent)
        {
            CacheSchema.Copy(LayerSchemaOf(layerHandle).Extent, extent);
        }

        internal static void Layer_QueryScaleRange(IntPtr layerHandle, ref double minScale, ref double maxScale)
        {
            LayerSchema schema = LayerSchemaOf(layerHandle);
            minScale = schema.MinScale;
            maxScale = schema.MaxScale;
        }

        internal static short Layer_GetTransparency(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).Transparency;
        }

        internal static LayerType Layer_GetLayerType(IntPtr layerHandle)
        {
            return (LayerType)LayerSchemaOf(layerHandle).LayerType;
        }

        internal static EditingType Layer_GetEditingType(IntPtr layerHandle)
        {
            return (EditingType)LayerSchemaOf(layerHandle).EditingType;
        }

        internal static bool Layer_GetDefaultVibility(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).Visible;
        }

        internal static bool Layer_GetIsVersioned(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).IsVersioned;
        }

        internal static string Layer_GetVersionName(IntPtr layerHandle)
        {
            return LayerSchemaOf(layerHandle).VersionName;
        }

        internal static void Layer_SetVersionName(IntPtr layerHandle, string versionName)
        {
            CoreLayer layer = CoreHandles.Of<CoreLayer>(layerHandle);
            layer.Schema.VersionName = versionName ?? string.Empty;
            layer.Cache.SaveSchema();
        }

        internal static string FeatureSourceSchema_GetName(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).Name;
        }

        internal static LayerType FeatureSourceSchema_GetLayerType(IntPtr nativeHandle)
        {
            return Layer_GetLayerType(nativeHandle);
        }

        internal static string FeatureSourceSchema_GetFeatureClassName(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).FeatureClassName;
        }

        internal static string FeatureSourceSchema_GetDefinitionExpression(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).DefinitionExpression;
        }

        internal static GeometryType FeatureSourceSchema_GetGeometryType(IntPtr nativeHandle)
        {
            return (GeometryType)LayerSchemaOf(nativeHandle).GeometryType;
        }

        internal static short FeatureSourceSchema_GetTransparency(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).Transparency;
        }

        internal static bool FeatureSourceSchema_GetVisibility(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).Visible;
        }

        internal static int FeatureSourceSchema_GetWorkspaceID(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).WorkspaceId;
        }

        internal static bool FeatureSourceSchema_GetIsVersioned(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).IsVersioned;
        }

        internal static EditingType FeatureSourceSchema_GetEditingType(IntPtr nativeHandle)
        {
            return (EditingType)LayerSchemaOf(nativeHandle).EditingType;
        }

        internal static void FeatureSourceSchema_QueryExtent(IntPtr nativeHandle, Envelope extent)
        {
            CacheSchema.Copy(LayerSchemaOf(nativeHandle).Extent, extent);
        }

        internal static void FeatureSourceSchema_QueryMaximumScale(IntPtr nativeHandle, ref double maxScale)
        {
            maxScale = LayerSchemaOf(nativeHandle).MaxScale;
        }

        internal static void FeatureSourceSchema_QueryMinimumScale(IntPtr nativeHandle, ref double minScale)
        {
            minScale = LayerSchemaOf(nativeHandle).MinScale;
        }

        internal static string FeatureSourceSchema_GetFeatureIDFieldName(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).FidField;
        }

        internal static string FeatureSourceSchema_GetGlobalIDFieldName(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).GlobalIdField;
        }

        internal static string FeatureSourceSchema_GetGeometryFieldName(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).GeometryField;
        }

        internal static string FeatureSourceSchema_GetDisplayFieldName(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).DisplayField;
        }

        internal static int FeatureSourceSchema_GetSubtypeFieldIndex(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).SubtypeIndex;
        }

        internal static int FeatureSourceSchema_GetFieldSchemaCount(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).Fields.Count;
        }

        internal static IntPtr FeatureSourceSchema_GetFieldSchema(IntPtr nativeHandle, int ordinal)
        {
            return CoreHandles.New(LayerSchemaOf(nativeHandle).Fields[ordinal]);
        }

        internal static IntPtr FeatureSourceSchema_GetRendererSchema(IntPtr nativeHandle)
        {
            return CoreHandles.New(LayerSchemaOf(nativeHandle).Renderer);
        }

        internal static int FeatureSourceSchema_GetLabelGroupSchemaCount(IntPtr nativeHandle)
        {
            return LayerSchemaOf(nativeHandle).LabelGroups.Count;
        }

        internal static IntPtr FeatureSourceSchema_GetLabelGroupSchema(IntPtr nativeHandle, int group)
        {
            return CoreHandles.New(new StringBuilder(LayerSchemaOf(nativeHandle).LabelGroups[group]));
        }

        internal static string LabelGroupSchema_GetName(IntPtr labelGroupSchemaHandle)
        {
            return CoreHandles.Of<StringBuilder>(labelGroupSchemaHandle).ToString();
        }

        /// <summary>
        /// The subtypes as a coded domain (code and name of each).
        /// </summary>
        internal static IntPtr FeatureSourceSchema_GetSubtypeSchema(IntPtr nativeHandle)
        {
            LayerSchema schema = LayerSchemaOf(nativeHandle);
            return CoreHandles.New(new DomainData { Name = schema.Name + "_Subtypes", CodedValues = schema.Subtypes });
        }

        internal static IntPtr SubtypeSchema_GetCodedDomainSchema(IntPtr hndSubtypeSchema)
        {
            return CoreHandles.New(CoreHandles.Of<DomainData>(hndSubtypeSchema));
        }

        internal static void SubtypeSchema_Release(IntPtr hndSubtypeSchema)
        {
            CoreHandles.Release(hndSubtypeSchema);
        }

        internal static void FeatureSourceSchema_Release(IntPtr nativeHandle)
        {
            CoreHandles.Release(nativeHandle);
        }

        #endregion

        #region Fields and domains

        private static FieldData FieldOf(IntPtr handle)
        {
            return CoreHandles.Of<FieldData>(handle);
        }

        internal static string FieldSchema_GetName(IntPtr fieldSchemaHandle)
        {
            return FieldOf(fieldSchemaHandle).Name;
        }

        /// <summary>
        /// The name the client uses is the field's name.
        /// </summary>
        internal static string FieldSchema_GetClientName(IntPtr fieldSchemaHandle)
        {
            return FieldOf(fieldSchemaHandle).Name;
        }

        internal static string FieldSchema_GetAlias(IntPtr fieldSchemaHandle)
        {
            FieldData field = FieldOf(fieldSchemaHandle);
            return string.IsNullOrEmpty(field.Alias) ? field.Name : field.Alias;
        }

        internal static NativeFieldType FieldSchema_GetNativeType(IntPtr fieldSchemaHandle)
        {
            return FieldOf(fieldSchemaHandle).NativeType;
        }

        internal static int FieldSchema_GetMaxLength(IntPtr fieldSchemaHandle)
        {
            return FieldOf(fieldSchemaHandle).Length;
        }

        internal static bool FieldSchema_IsEditable(IntPtr fieldSchemaHandle)
        {
            return FieldOf(fieldSchemaHandle).Editable;
        }

        internal static bool FieldSchema_IsNullable(IntPtr fieldSchemaHandle)
        {
            return FieldOf(fieldSchemaHandle).Nullable;
        }

        /// <summary>
        /// The default of the field for the subtype at the position given.
        /// </summary>
        internal static object FieldSchema_GetDefaultValue(IntPtr fieldSchemaHandle, int subtypeIndex)
        {
            return DefaultOf(FieldOf(fieldSchemaHandle), subtypeIndex);
        }

        private static object DefaultOf(FieldData field, int subtypeIndex)
        {
            object value = field.SubtypeDefaults != null && subtypeIndex >= 0 && subtypeIndex < field.SubtypeDefaults.Count ? field.SubtypeDefaults[subtypeIndex] : field.Default;
            return value == null ? DBNull.Value : CoreValues.FromStored(field.NativeType, value);
        }

        internal static IntPtr FieldSchema_GetDomainSchema(IntPtr fieldSchemaHandle, int subtypeIndex)
        {
            FieldData field = FieldOf(fieldSchemaHandle);
            return subtypeIndex >= 0 && subtypeIndex < field.Domains.Count ? CoreHandles.New(field.Domains[subtypeIndex]) : IntPtr.Zero;
        }

        internal static void FieldSchema_Release(IntPtr handle)
        {
            CoreHandles.Release(handle);
        }

        private static DomainData DomainOf(IntPtr handle)
        {
            return CoreHandles.Of<DomainData>(handle);
        }

        internal static DomainType DomainSchema_GetType(IntPtr domainSchemaHandle)
        {
            return (DomainType)DomainOf(domainSchemaHandle).Type;
        }

        internal static string DomainSchema_GetName(IntPtr domainSchemaHandle)
        {
            return DomainOf(domainSchemaHandle).Name;
        }

        internal static void DomainSchema_Release(IntPtr domainSchemaHandle)
        {
            CoreHandles.Release(domainSchemaHandle);
        }

        internal static int CodedDomainSchema_GetCodedValueSchemaCount(IntPtr hndCodedDomainSchema)
        {
            return DomainOf(hndCodedDomainSchema).CodedValues.Count;
        }

        internal static IntPtr CodedDomainSchema_GetCodedValueSchema(IntPtr hndCodedDomainSchema, int i)
        {
            return CoreHandles.New(DomainOf(hndCodedDomainSchema).CodedValues[i]);
        }

        internal static object CodedValueSchema_GetCode(IntPtr codedValueSchemaHandle)
        {
            object code = CoreHandles.Of<CodedValueData>(codedValueSchemaHandle).Code;
            // JSON numbers read back as long; codes are the field's integer or text values.
            return code is long ? (object)Convert.ToInt32(code, CultureInfo.InvariantCulture) : code ?? DBNull.Value;
        }

        internal static string CodedValueSchema_GetLabel(IntPtr hndCodedValueSchema)
        {
            return CoreHandles.Of<CodedValueData>(hndCodedValueSchema).Name;
        }

        internal static void CodedValueSchema_Release(IntPtr handle)
        {
            CoreHandles.Release(handle);
        }

        internal static object RangeDomainSchema_GetMinValue(IntPtr domainSchemaHandle)
        {
            return DomainOf(domainSchemaHandle).MinValue ?? DBNull.Value;
        }

        internal static object RangeDomainSchema_GetMaxValue(IntPtr domainSchemaHandle)
        {
            return DomainOf(domainSchemaHandle).MaxValue ?? DBNull.Value;
        }

        internal static DomainType Domain_GetType(IntPtr domainHandle)
        {
            return DomainSchema_GetType(domainHandle);
        }

        internal static string Domain_GetName(IntPtr domainHandle)
        {
            return DomainSchema_GetName(domainHandle);
        }

        internal static int CodedDomain_GetCount(IntPtr domainHandle)
        {
            return DomainOf(domainHandle).CodedValues.Count;
        }

        internal static object CodedDomain_GetCode(IntPtr domainHandle, int index)
        {
            object code = DomainOf(domainHandle).CodedValues[index].Code;
            return code is long ? (object)Convert.ToInt32(code, CultureInfo.InvariantCulture) : code ?? DBNull.Value;
        }

        internal static string CodedDomain_GetLabel(IntPtr domainHandle, int index)
        {
            return DomainOf(domainHandle).CodedValues[index].Name;
        }

        internal static object RangeDomain_GetMinValue(IntPtr domainHandle)
        {
            return RangeDomainSchema_GetMinValue(domainHandle);
        }

        internal static object RangeDomain_GetMaxValue(IntPtr domainHandle)
        {
            return RangeDomainSchema_GetMaxValue(domainHandle);
        }

        #endregion

        #region Feature layer (9.3)

        private static CoreLayer LayerOf(IntPtr handle)
        {
            return CoreHandles.Of<CoreLayer>(handle);
        }

        private static FieldData FieldOf(IntPtr layerHandle, int index)
        {
            return LayerOf(layerHandle).Schema.Fields[index];
        }

        internal static string FeatureLayer_GetFeatureClassName(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.FeatureClassName;
        }

        internal static string FeatureLayer_GetServerDefinitionExpression(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.DefinitionExpression;
        }

        internal static GeometryType FeatureLayer_GetGeometryType(IntPtr featureLayerHandle)
        {
            return (GeometryType)LayerOf(featureLayerHandle).Schema.GeometryType;
        }

        internal static string FeatureLayer_GetFidColumnName(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.FidField;
        }

        internal static string FeatureLayer_GetGeometryColumnName(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.GeometryField;
        }

        internal static string FeatureLayer_GetDisplayColumnName(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.DisplayField;
        }

        internal static int FeatureLayer_GetFieldCount(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.Fields.Count;
        }

        internal static NativeFieldType FeatureLayer_GetNativeFieldType(IntPtr featureLayerHandle, int index)
        {
            return FieldOf(featureLayerHandle, index).NativeType;
        }

        internal static Type FeatureLayer_GetFieldType(IntPtr featureLayerHandle, int index)
        {
            return FromNativeType(FeatureLayer_GetNativeFieldType(featureLayerHandle, index));
        }

        internal static bool FeatureLayer_GetIsFieldEditable(IntPtr featureLayerHandle, int index)
        {
            return FieldOf(featureLayerHandle, index).Editable;
        }

        internal static bool FeatureLayer_GetIsFieldNullable(IntPtr featureLayerHandle, int index)
        {
            return FieldOf(featureLayerHandle, index).Nullable;
        }

        internal static string FeatureLayer_GetFieldName(IntPtr featureLayerHandle, int index)
        {
            return FieldOf(featureLayerHandle, index).Name;
        }

        internal static string FeatureLayer_GetFieldAliasName(IntPtr featureLayerHandle, int index)
        {
            return FieldOf(featureLayerHandle, index).Alias;
        }

        internal static int FeatureLayer_GetFieldMaxLength(IntPtr featureLayerHandle, int index)
        {
            return FieldOf(featureLayerHandle, index).Length;
        }

        /// <summary>
        /// The default of the field for the subtype with the code given.
        /// </summary>
        internal static object FeatureLayer_GetFieldDefaultValue(IntPtr featureLayerHandle, int index, int subtypeCode)
        {
            CoreLayer layer = LayerOf(featureLayerHandle);
            return DefaultOf(layer.Schema.Fields[index], SubtypeIndexOf(layer.Schema, subtypeCode));
        }

        private static int SubtypeIndexOf(LayerSchema schema, int subtypeCode)
        {
            return schema.Subtypes.FindIndex(s => Convert.ToInt32(s.Code, CultureInfo.InvariantCulture) == subtypeCode);
        }

        internal static int FeatureLayer_GetGidFieldIndex(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.GlobalIdIndex;
        }

        internal static int FeatureLayer_GetSubtypeFieldIndex(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.SubtypeIndex;
        }

        internal static IntPtr FeatureLayer_GetSubtypes(IntPtr featureLayerHandle)
        {
            return FeatureSourceSchema_GetSubtypeSchema(featureLayerHandle);
        }

        internal static IntPtr FeatureLayer_GetDomain(IntPtr featureLayerHandle, int fieldIndex, int subtypeCode)
        {
            CoreLayer layer = LayerOf(featureLayerHandle);
            List<DomainData> domains = layer.Schema.Fields[fieldIndex].Domains;
            int index = layer.Schema.Subtypes.Count == 0 ? 0 : SubtypeIndexOf(layer.Schema, subtypeCode);
            return index >= 0 && index < domains.Count ? CoreHandles.New(domains[index]) : IntPtr.Zero;
        }

        internal static bool FeatureLayer_HasAttachments(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).Schema.HasAttachments;
        }

        internal static void FeatureLayer_SetAllowDuplicateLabels(IntPtr featureLayerHandle, bool allowDuplicateLabels)
        {
            LayerOf(featureLayerHandle).AllowDuplicateLabels = allowDuplicateLabels;
        }

        internal static bool FeatureLayer_GetAllowDuplicateLabels(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).AllowDuplicateLabels;
        }

        internal static bool FeatureLayer_IsDataCached(IntPtr featureLayerHandle, Envelope extent)
        {
            return LayerOf(featureLayerHandle).CachedAreas.Exists(area => area.Intersects(extent));
        }

        internal static int FeatureLayer_QueryMissingDataAreas(IntPtr featureLayerHandle, ref IntPtr missingAreasHandle, Envelope extent)
        {
            List<Envelope> missing = LayerOf(featureLayerHandle).MissingAreas(extent);
            missingAreasHandle = missing.Count == 0 ? IntPtr.Zero : CoreHandles.New(missing);
            return missing.Count;
        }

        internal static void FeatureLayer_FreeMissingDataAreas(IntPtr missingAreasHandle)
        {
            CoreHandles.Release(missingAreasHandle);
        }

        internal static void FeatureLayer_MarkAsCached(IntPtr featureLayerHandle, Envelope extent)
        {
            LayerOf(featureLayerHandle).MarkAsCached(extent);
        }

        internal static int FeatureLayer_GetFeatureCount(IntPtr featureLayerHandle, LayerEditState editState)
        {
            return LayerOf(featureLayerHandle).Count((EditState)editState);
        }

        internal static LayerEditState FeatureLayer_GetFeatureEditState(IntPtr featureLayerHandle, int fid)
        {
            return (LayerEditState)LayerOf(featureLayerHandle).StateOf(fid);
        }

        internal static bool FeatureLayer_HasEdits(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).HasEdits;
        }

        internal static int FeatureLayer_GetNewFeatureID(IntPtr featureLayerHandle)
        {
            return LayerOf(featureLayerHandle).NewFid();
        }

        internal static IntPtr FeatureLayer_CreateFeatureReader(IntPtr featureLayerHandle, int statusFilter, Envelope extent, string whereClause, bool ignoreCase, int[] list, int count, bool exclusive)
        {
            int[] fids = list == null ? null : list.Take(count).ToArray();
            return NewReader(LayerOf(featureLayerHandle), (EditState)statusFilter, extent, whereClause, fids);
        }

        internal static void FeatureLayer_StoreBlob(IntPtr featureLayerHandle, ref long key, byte[] data, int size)
        {
            key = CoreBlobs.Store(data.Take(size).ToArray());
        }

        internal static FeatureHandle FeatureLayer_GetCurrentFeatureAsMutable(IntPtr featureLayerHandle, int fid)
        {
            return FeatureSource_GetCurrentFeatureAsMutable(featureLayerHandle, fid);
        }

        internal static FeatureHandle FeatureLayer_GetOriginalFeature(IntPtr featureLayerHandle, int fid)
        {
            return FeatureSource_GetOriginalFeature(featureLayerHandle, fid);
        }

        internal static TransactionErrors FeatureLayer_SaveOriginalMutableFeature(IntPtr featureLayerHandle, IntPtr featureHandle)
        {
            return FeatureSource_SaveOriginalFeature(featureLayerHandle, featureHandle);
        }

        internal static TransactionErrors FeatureLayer_SaveNewMutableFeature(IntPtr featureLayerHandle, IntPtr featureHandle)
        {
            return FeatureSource_SaveNewFeature(featureLayerHandle, featureHandle);
        }

        internal static TransactionErrors FeatureLayer_SaveModifiedMutableFeature(IntPtr featureLayerHandle, IntPtr featureHandle)
        {
            return FeatureSource_SaveModifiedFeature(featureLayerHandle, featureHandle);
        }

        internal static void FeatureLayer_DeleteFeatures(IntPtr featureLayerHandle, Envelope extent, int[] fid, int cFid)
        {
            FeatureSource_DeleteFeatures(featureLayerHandle, extent, fid, cFid);
        }

        internal static FidListHandle FeatureLayer_CancelFeatureUpdates(IntPtr featureLayerHandle, Envelope extent, int[] fids, int cFid)
        {
            return FeatureSource_CancelFeatureUpdates(featureLayerHandle, extent, fids, cFid);
        }

        internal static void FeatureLayer_CancelEditsAndRemoveFeatures(IntPtr featureLayerHandle, Envelope extent, int[] fids, int cFid)
        {
            FeatureSource_CancelEditsAndRemoveFeatures(featureLayerHandle, extent, fids, cFid);
        }

        internal static void FeatureLayer_CommitFeatures(IntPtr featureLayerHandle, int[] oldFids, int[] newFids, int cFid)
        {
            FeatureSource_CommitFeatures(featureLayerHandle, oldFids, newFids, cFid);
        }

        internal static FidListHandle FeatureLayer_RemoveOriginalFeatures(IntPtr featureLayerHandle, Envelope extent, string whereClause, int[] fids, int fidCount, bool intersectingFeatures)
        {
            return FeatureSource_RemoveOriginalFeatures(featureLayerHandle, extent, whereClause, fids, fidCount, intersectingFeatures);
        }

        internal static void FeatureLayer_SynchronizeServerFeatures(IntPtr featureLayerHandle, ref int[] addedFids, ref int[] updatedFids, ref int[] removedFids, ref int[] receivedFids, byte[] data, int startIndex)
        {
            FeatureSource_SynchronizeServerFeatures(featureLayerHandle, ref addedFids, ref updatedFids, ref removedFids, ref receivedFids, data, startIndex);
        }

        #endregion

        #region Feature source (10.x)

        internal static int FeatureSource_GetID(IntPtr nativeHandle)
        {
            return LayerOf(nativeHandle).Schema.Id;
        }

        internal static bool FeatureSource_GetAllowDuplicateLabels(IntPtr nativeHandle)
        {
            return LayerOf(nativeHandle).AllowDuplicateLabels;
        }

        internal static void FeatureSource_SetAllowDuplicateLabels(IntPtr nativeHandle, bool allow)
        {
            LayerOf(nativeHandle).AllowDuplicateLabels = allow;
        }

        internal static bool FeatureSource_HasEdits(IntPtr nativeHandle)
        {
            return LayerOf(nativeHandle).HasEdits;
        }

        internal static string FeatureSource_GetVersionName(IntPtr nativeHandle)
        {
            return LayerOf(nativeHandle).Schema.VersionName;
        }

        internal static void FeatureSource_SetVersionName(IntPtr nativeHandle, string versionName)
        {
            Layer_SetVersionName(nativeHandle, versionName);
        }

        internal static bool FeatureSource_IsDataCached(IntPtr nativeHandle, Envelope extent)
        {
            return FeatureLayer_IsDataCached(nativeHandle, extent);
        }

        internal static IntPtr FeatureSource_GetMissingDataAreas(IntPtr nativeHandle, Envelope extent)
        {
            return CoreHandles.New(LayerOf(nativeHandle).MissingAreas(extent));
        }

        internal static void FeatureSource_MarkAsCached(IntPtr nativeHandle, Envelope extent)
        {
            LayerOf(nativeHandle).MarkAsCached(extent);
        }

        internal static int FeatureSource_GetFeatureCount(IntPtr nativeHandle, EditState state)
        {
            return LayerOf(nativeHandle).Count(state);
        }

        internal static EditState FeatureSource_GetFeatureEditState(IntPtr nativeHandle, int fid)
        {
            return LayerOf(nativeHandle).StateOf(fid);
        }

        internal static int FeatureSource_GetNewFeatureID(IntPtr nativeHandle)
        {
            return LayerOf(nativeHandle).NewFid();
        }

        internal static void FeatureSource_StoreBlob(IntPtr nativeHandle, ref long blobHandle, byte[] blob, int blobCount)
        {
            FeatureLayer_StoreBlob(nativeHandle, ref blobHandle, blob, blobCount);
        }

        private static IntPtr NewReader(CoreLayer layer, EditState state, Envelope extent, string whereClause, int[] fids)
        {
            return CoreHandles.New(new CoreFeatureReader { Layer = layer, Features = layer.Select(state, extent, whereClause, fids) });
        }

        internal static IntPtr FeatureSource_CreateFeatureWriter(IntPtr nativeHandle)
        {
            return CoreHandles.New(new CoreFeatureWriter { Layer = LayerOf(nativeHandle) });
        }

        internal static IntPtr FeatureSource_GetCurrentFeatureAsMutable(IntPtr nativeHandle, int fid)
        {
            return CoreHandles.New(LayerOf(nativeHandle).Current(fid));
        }

        internal static IntPtr FeatureSource_GetOriginalFeature(IntPtr nativeHandle, int fid)
        {
            return CoreHandles.New(LayerOf(nativeHandle).Original(fid));
        }

        internal static TransactionErrors FeatureSource_SaveNewFeature(IntPtr nativeHandle, IntPtr newFeatureHandle)
        {
            return LayerOf(nativeHandle).SaveNew(CoreHandles.Of<CoreFeature>(newFeatureHandle));
        }

        internal static TransactionErrors FeatureSource_SaveModifiedFeature(IntPtr nativeHandle, IntPtr modifiedFeatureHandle)
        {
            return LayerOf(nativeHandle).SaveModified(CoreHandles.Of<CoreFeature>(modifiedFeatureHandle));
        }

        internal static TransactionErrors FeatureSource_SaveOriginalFeature(IntPtr nativeHandle, IntPtr originalFeatureHandle)
        {
            return LayerOf(nativeHandle).SaveOriginal(CoreHandles.Of<CoreFeature>(originalFeatureHandle));
        }

        internal static void FeatureSource_DeleteFeatures(IntPtr nativeHandle, Envelope envelope, int[] fids, int fidsCount)
        {
            LayerOf(nativeHandle).Delete(fids.Take(fidsCount), envelope);
        }

        internal static FidListHandle FeatureSource_CancelFeatureUpdates(IntPtr nativeHandle, Envelope envelope, int[] fids, int fidCount)
        {
            int[] canceled = LayerOf(nativeHandle).CancelEdits(fids == null ? null : fids.Take(fidCount).ToArray(), envelope);
            return CoreHandles.New(canceled);
        }

        internal static void FeatureSource_CancelEditsAndRemoveFeatures(IntPtr nativeHandle, Envelope updatedExtent, int[] featuresToDelete, int featuresToDeleteCount)
        {
            LayerOf(nativeHandle).RemoveAll(featuresToDelete.Take(featuresToDeleteCount), updatedExtent);
        }

        internal static void FeatureSource_CommitFeatures(IntPtr nativeHandle, int[] oldFids, int[] newFids, int oldFidsCount)
        {
            LayerOf(nativeHandle).Commit(oldFids, newFids, oldFidsCount);
        }

        internal static FidListHandle FeatureSource_RemoveOriginalFeatures(IntPtr nativeHandle, Envelope extent, string whereClause, int[] fids, int numFids, bool intersectingFeatures)
        {
            int[] removed = LayerOf(nativeHandle).RemoveUnedited(extent, whereClause, fids == null ? null : fids.Take(numFids).ToArray());
            return CoreHandles.New(removed);
        }

        /// <summary>
        /// Features sent by the server, as the sync agents pass them on: from the start index, a
        /// count (Int32), then for each feature its id (Int32), whether it is removed (Boolean)
        /// and, when it is not, its values in field order and its geometry (see CoreServerData).
        /// Unedited features are replaced; of edited ones only the original is.
        /// </summary>
        internal static void FeatureSource_SynchronizeServerFeatures(IntPtr nativeHandle, ref int[] addedFids, ref int[] updatedFids, ref int[] removedFids, ref int[] editedFids, byte[] data, int start)
        {
            CoreLayer layer = LayerOf(nativeHandle);
            List<int> added = new List<int>(), updated = new List<int>(), removed = new List<int>(), edited = new List<int>();
            layer.Cache.InTransaction(delegate
            {
                foreach (CoreFeature feature in CoreServerData.ReadFeatures(layer, data, start, removed))
                {
                    EditState state = layer.StateOf(feature.Fid);
                    if (state != EditState.NotDefined && state != EditState.Original)
                    {
                        edited.Add(feature.Fid);
                    }
                    (state == EditState.NotDefined ? added : updated).Add(feature.Fid);
                    layer.SaveOriginal(feature);
                }
                if (removed.Count > 0)
                {
                    layer.RemoveUnedited(null, null, removed.ToArray());
                }
                return true;
            });
            addedFids = added.ToArray();
            updatedFids = updated.ToArray();
            removedFids = removed.ToArray();
            editedFids = edited.ToArray();
        }

        internal static IntPtr FeatureSource_QueryIndexes(IntPtr nativeHandle)
        {
            CoreLayer layer = LayerOf(nativeHandle);
            List<string> indexes = new List<string>();
            lock (layer.Cache.Sync)
            using (System.Data.SQLite.SQLiteCommand command = layer.Cache.Command("SELECT sql FROM sqlite_master WHERE type = 'index' AND tbl_name = @p0 AND sql IS NOT NULL", "F" + layer.Schema.Id.ToString(CultureInfo.InvariantCulture)))
            using (System.Data.SQLite.SQLiteDataReader reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    indexes.Add(reader.GetString(0));
                }
            }
            return CoreHandles.New(indexes);
        }

        internal static bool FeatureSource_CreateIndex(IntPtr nativeHandle, string indexName, string columnNames)
        {
            CoreLayer layer = LayerOf(nativeHandle);
            try
            {
                layer.Cache.Execute("CREATE INDEX \"" + indexName.Replace("\"", "\"\"") + "\" ON F" + layer.Schema.Id.ToString(CultureInfo.InvariantCulture) + " (" + columnNames + ")");
                return true;
            }
            catch (System.Data.SQLite.SQLiteException)
            {
                return false;
            }
        }

        internal static void FeatureSource_DropIndex(IntPtr nativeHandle, string indexName)
        {
            LayerOf(nativeHandle).Cache.Execute("DROP INDEX IF EXISTS \"" + indexName.Replace("\"", "\"\"") + "\"");
        }

        internal static void FeatureSource_SetMetaData(IntPtr nativeHandle, byte[] metadata, int metadataCount)
        {
            LayerOf(nativeHandle).MetaData = metadata == null ? null : metadata.Take(metadataCount).ToArray();
        }

        internal static byte[] LoadFeatureSourceMetaDataData(IntPtr featureSourceHandle)
        {
            return LayerOf(featureSourceHandle).MetaData;
        }

        #endregion

        #region Lists

        internal static int[] FIDList_GetFids(FidListHandle fidListHandle)
        {
            int[] fids = CoreHandles.Get<int[]>(fidListHandle.Handle);
            return fids == null ? new int[0] : (int[])fids.Clone();
        }

        internal static int ExtentList_GetCount(IntPtr handle)
        {
            return CoreHandles.Of<List<Envelope>>(handle).Count;
        }

        internal static void ExtentList_QueryExtent(IntPtr handle, int i, Envelope extent)
        {
            extent.Initialize(CoreHandles.Of<List<Envelope>>(handle)[i]);
        }

        internal static void ExtentList_Release(IntPtr handle)
        {
            CoreHandles.Release(handle);
        }

        internal static int StringVector_GeteCount(IntPtr handle)
        {
            return CoreHandles.Of<List<string>>(handle).Count;
        }

        internal static string StringVector_GeteValue(IntPtr handle, int i)
        {
            return CoreHandles.Of<List<string>>(handle)[i];
        }

        internal static void StringVector_Release(IntPtr handle)
        {
            CoreHandles.Release(handle);
        }

        #endregion

        #region Features, geometries, attributes

        private static CoreFeature FeatureOf(IntPtr handle)
        {
            return CoreHandles.Of<CoreFeature>(handle);
        }

        internal static int Feature_GetID(IntPtr featureHandle)
        {
            return FeatureOf(featureHandle).Fid;
        }

        internal static uint Feature_GetChecksum(IntPtr featureHandle)
        {
            return FeatureOf(featureHandle).Checksum;
        }

        internal static object Feature_GetValue(IntPtr featureHandle, int index)
        {
            CoreFeature feature = FeatureOf(featureHandle);
            if (index == feature.Layer.Schema.FidIndex)
            {
                return feature.Fid;
            }
            return index >= 0 && index < feature.Values.Length ? feature.Values[index] ?? DBNull.Value : DBNull.Value;
        }

        internal static GeometryHandle Feature_GetGeometry(IntPtr featureHandle)
        {
            CoreGeometry geometry = FeatureOf(featureHandle).Geometry;
            return CoreHandles.New(geometry == null ? null : geometry.Clone());
        }

        internal static void Feature_Release(IntPtr featureHandle)
        {
            CoreHandles.Release(featureHandle);
        }

        internal static FeatureHandle MutableFeature_Create(IntPtr featureLayerHandle, int fid)
        {
            return CoreHandles.New(new CoreFeature(LayerOf(featureLayerHandle), fid));
        }

        internal static FeatureHandle MutableFeature_Copy(IntPtr featureHandle)
        {
            return CoreHandles.New(FeatureOf(featureHandle).Copy());
        }

        internal static void MutableFeature_SetGeometry(IntPtr memoryFeatureHandle, IntPtr geometryHandle)
        {
            CoreFeature feature = FeatureOf(memoryFeatureHandle);
            CoreGeometry geometry = CoreHandles.Get<CoreGeometry>(geometryHandle);
            feature.Geometry = geometry == null ? null : geometry.Clone();
            feature.GeometryChanged = true;
        }

        internal static void MutableFeature_SetAttribute(IntPtr memoryFeatureHandle, IntPtr attributeHandle, int index)
        {
            CoreFeature feature = FeatureOf(memoryFeatureHandle);
            CoreAttribute attribute = CoreHandles.Get<CoreAttribute>(attributeHandle);
            object value = attribute == null ? DBNull.Value : attribute.Value;
            if (attribute != null && (attribute.Type == NativeFieldType.Blob || attribute.Type == NativeFieldType.Raster) && value is long)
            {
                value = (object)CoreBlobs.Take((long)value) ?? DBNull.Value;
                if (attribute.Type == NativeFieldType.Raster && value is byte[])
                {
                    value = new Bitmap(new MemoryStream((byte[])value));
                }
            }
            if (index == feature.Layer.Schema.FidIndex)
            {
                return;
            }
            feature.Values[index] = value;
            feature.Changed[index] = true;
        }

        /// <summary>
        /// Blobs are taken into the feature when set, so none is left to delete.
        /// </summary>
        internal static void MutableFeature_DeleteBlobs(IntPtr memoryFeatureHandle)
        {
        }

        /// <summary>
        /// What differs from the original version of the feature: whether the geometry does, and
        /// for each attribute (all fields but the geometry, in field order) 1 when it does.
        /// </summary>
        internal static bool MutableFeature_QueryModifications(IntPtr memoryFeatureHandle, ref bool geometry, int[] attributes)
        {
            CoreFeature feature = FeatureOf(memoryFeatureHandle);
            CoreFeature original = feature.Layer.Original(feature.Fid);
            bool any = false;
            geometry = original == null || !SameBytes(original.Geometry, feature.Geometry);
            any |= geometry;
            for (int i = 0; i < attributes.Length && i < feature.Values.Length; i++)
            {
                bool changed = original == null || !Equals(Convert.ToString(original.Values[i], CultureInfo.InvariantCulture), Convert.ToString(feature.Values[i], CultureInfo.InvariantCulture));
                attributes[i] = changed ? 1 : 0;
                any |= changed;
            }
            return any;
        }

        private static bool SameBytes(CoreGeometry a, CoreGeometry b)
        {
            if (a == null || b == null)
            {
                return a == b;
            }
            return a.ToBytes().SequenceEqual(b.ToBytes());
        }

        internal static GeometryHandle Geometry_Create(GeometryType type, int[] parts, int partCount, double[] xyCoordinates, int coordCount)
        {
            return CoreHandles.New(new CoreGeometry
            {
                Type = type,
                Parts = parts.Take(partCount).ToArray(),
                Xy = xyCoordinates.Take(coordCount * 2).ToArray()
            });
        }

        /// <summary>
        /// The older form, with the cache (whose precision the native geometry took) first.
        /// </summary>
        internal static GeometryHandle Geometry_Create(IntPtr cacheHandle, GeometryType type, int[] parts, int partCount, double[] xyCoordinates, int coordCount)
        {
            return Geometry_Create(type, parts, partCount, xyCoordinates, coordCount);
        }

        internal static void Geometry_QueryPoints(IntPtr geometryHandle, double[] coordinates, IntPtr mobileCacheHandle)
        {
            Geometry_QueryPoints(geometryHandle, coordinates);
        }

        internal static int Geometry_GetPartCount(IntPtr geometryHandle)
        {
            return CoreHandles.Of<CoreGeometry>(geometryHandle).Parts.Length;
        }

        internal static void Geometry_QueryParts(IntPtr geometryHandle, int[] parts)
        {
            int[] values = CoreHandles.Of<CoreGeometry>(geometryHandle).Parts;
            Array.Copy(values, parts, Math.Min(values.Length, parts.Length));
        }

        internal static int Geometry_GetPointCount(IntPtr geometryHandle)
        {
            return CoreHandles.Of<CoreGeometry>(geometryHandle).PointCount;
        }

        internal static void Geometry_QueryPoints(IntPtr geometryHandle, double[] points)
        {
            double[] values = CoreHandles.Of<CoreGeometry>(geometryHandle).Xy;
            Array.Copy(values, points, Math.Min(values.Length, points.Length));
        }

        internal static void Geometry_Release(IntPtr geometryHandle)
        {
            CoreHandles.Release(geometryHandle);
        }

        private static AttributeHandle NewAttribute(NativeFieldType type, object value)
        {
            return CoreHandles.New(new CoreAttribute { Type = type, Value = value });
        }

        internal static AttributeHandle Attribute_CreateNull(NativeFieldType type)
        {
            return NewAttribute(type, DBNull.Value);
        }

        internal static AttributeHandle Attribute_CreateInt16(short value)
        {
            return NewAttribute(NativeFieldType.Int16, value);
        }

        internal static AttributeHandle Attribute_CreateInt32(int value)
        {
            return NewAttribute(NativeFieldType.Int32, value);
        }

        internal static AttributeHandle Attribute_CreateOid(int value)
        {
            return NewAttribute(NativeFieldType.Oid, value);
        }

        internal static AttributeHandle Attribute_CreateSingle(float value)
        {
            return NewAttribute(NativeFieldType.Single, value);
        }

        internal static AttributeHandle Attribute_CreateDouble(double value)
        {
            return NewAttribute(NativeFieldType.Double, value);
        }

        /// <summary>
        /// A date given as an OLE Automation date.
        /// </summary>
        internal static AttributeHandle Attribute_CreateDate(double value)
        {
            return NewAttribute(NativeFieldType.Date, DateTime.FromOADate(value));
        }

        internal static AttributeHandle Attribute_CreateString(string value)
        {
            return NewAttribute(NativeFieldType.String, value);
        }

        internal static AttributeHandle Attribute_CreateGuid(string value)
        {
            return NewAttribute(NativeFieldType.Guid, new Guid(value));
        }

        internal static AttributeHandle Attribute_CreateGlobalID(string value)
        {
            return NewAttribute(NativeFieldType.GlobalID, new GlobalId(value));
        }

        /// <summary>
        /// A blob stored before under the key.
        /// </summary>
        internal static AttributeHandle Attribute_CreateBlob(long value)
        {
            return NewAttribute(NativeFieldType.Blob, value);
        }

        internal static AttributeHandle Attribute_CreateRaster(long value)
        {
            return NewAttribute(NativeFieldType.Raster, value);
        }

        internal static void Attribute_Release(IntPtr attributeHandle)
        {
            CoreHandles.Release(attributeHandle);
        }

        #endregion

        #region Readers and writers

        private static CoreFeatureReader ReaderOf(IntPtr handle)
        {
            return CoreHandles.Of<CoreFeatureReader>(handle);
        }

        internal static bool FeatureReader_MoveNext(IntPtr featureReaderHandle)
        {
            CoreFeatureReader reader = ReaderOf(featureReaderHandle);
            if (reader.Position < reader.Features.Count)
            {
                reader.Position++;
            }
            return reader.Position < reader.Features.Count;
        }

        internal static void FeatureReader_Reset(IntPtr featureReaderHandle)
        {
            ReaderOf(featureReaderHandle).Position = -1;
        }

        internal static FeatureHandle FeatureReader_GetCurrentFeature(IntPtr featureReaderHandle)
        {
            CoreFeature current = ReaderOf(featureReaderHandle).Current;
            return CoreHandles.New(current == null ? null : current.Copy());
        }

        internal static IntPtr FeatureReader_GetFeatureWriter(IntPtr featureReaderHandle)
        {
            return CoreHandles.New(new CoreFeatureWriter { Layer = ReaderOf(featureReaderHandle).Layer });
        }

        internal static void FeatureReader_Release(IntPtr featureReaderHandle)
        {
            CoreHandles.Release(featureReaderHandle);
        }

        private static CoreFeatureWriter WriterOf(IntPtr handle)
        {
            return CoreHandles.Of<CoreFeatureWriter>(handle);
        }

        internal static bool FeatureWriter_AddFeature(IntPtr featureWriterHandle, IntPtr featureHandle)
        {
            WriterOf(featureWriterHandle).Edits.Add(new KeyValuePair<EditState, CoreFeature>(EditState.Added, FeatureOf(featureHandle).Copy()));
            return true;
        }

        internal static bool FeatureWriter_ModifyFeature(IntPtr featureWriterHandle, IntPtr featureHandle)
        {
            WriterOf(featureWriterHandle).Edits.Add(new KeyValuePair<EditState, CoreFeature>(EditState.Modified, FeatureOf(featureHandle).Copy()));
            return true;
        }

        internal static bool FeatureWriter_DeleteFeature(IntPtr featureWriterHandle, IntPtr featureHandle)
        {
            WriterOf(featureWriterHandle).Edits.Add(new KeyValuePair<EditState, CoreFeature>(EditState.Deleted, FeatureOf(featureHandle).Copy()));
            return true;
        }

        internal static bool FeatureWriter_ApplyChanges(IntPtr writerHandle, ref int[] addedFids, ref int[] updatedFids, ref int[] removedFids, Envelope extent)
        {
            CoreFeatureWriter writer = WriterOf(writerHandle);
            List<int> added = new List<int>(), updated = new List<int>(), removed = new List<int>();
            bool applied = writer.Layer.Apply(writer, added, updated, removed, extent);
            addedFids = added.ToArray();
            updatedFids = updated.ToArray();
            removedFids = removed.ToArray();
            return applied;
        }

        internal static void FeatureWriter_Release(IntPtr featureWriterHandle)
        {
            CoreHandles.Release(featureWriterHandle);
        }

        #endregion

        #region Attachments

        internal static bool FeatureSource_HasAttachments(IntPtr nativeHandle)
        {
            return LayerOf(nativeHandle).Schema.HasAttachments;
        }

        internal static int FeatureSource_GetAttachmentFieldCount(IntPtr nativeHandle)
        {
            return CoreLayer.AttachmentFields.Length;
        }

        internal static string FeatureSource_GetAttachmentFieldName(IntPtr featureSourceHandle, int index)
        {
            return CoreLayer.AttachmentFields[index];
        }

        internal static int FeatureSource_GetAttachmentIDFieldIndex(IntPtr nativeHandle)
        {
            return 0;
        }

        internal static int FeatureSource_GetAttachmentFeatureIDFieldIndex(IntPtr nativeHandle)
        {
            return 1;
        }

        internal static IntPtr FeatureSource_CreateAttachmentReader(IntPtr nativeHandle, int editState, int[] fidArray, int fidArrayCount)
        {
            int[] fids = fidArray == null ? null : fidArray.Take(fidArrayCount).ToArray();
            return CoreHandles.New(new CoreAttachmentReader { Attachments = LayerOf(nativeHandle).SelectAttachments((EditState)editState, fids) });
        }

        internal static bool FeatureSource_CommitAttachments(IntPtr nativeHandle, int[] attachmentAidArray, int[] attachmentFidArray, int numberOfAttachmentsAdded)
        {
            LayerOf(nativeHandle).CommitAttachments(attachmentAidArray, numberOfAttachmentsAdded);
            return true;
        }

        internal static bool FeatureSource_RemoveAttachments(IntPtr nativeHandle, int[] deleteAidArray, int numberOfDeleteEdits)
        {
            LayerOf(nativeHandle).RemoveAttachments(deleteAidArray, numberOfDeleteEdits);
            return true;
        }

        internal static bool AttachmentReader_MoveNext(IntPtr attachmentReaderHandle)
        {
            CoreAttachmentReader reader = CoreHandles.Of<CoreAttachmentReader>(attachmentReaderHandle);
            if (reader.Position < reader.Attachments.Count)
            {
                reader.Position++;
            }
            return reader.Position < reader.Attachments.Count;
        }

        internal static IntPtr AttachmentReader_GetCurrentAttachment(IntPtr attachmentReaderHandle)
        {
            CoreAttachmentReader reader = CoreHandles.Of<CoreAttachmentReader>(attachmentReaderHandle);
            return CoreHandles.New(reader.Attachments[reader.Position]);
        }

        internal static void AttachmentReader_Release(IntPtr attachmentReaderHandle)
        {
            CoreHandles.Release(attachmentReaderHandle);
        }

        internal static int Attachment_GetID(IntPtr attachmentHandle)
        {
            return CoreHandles.Of<CoreAttachment>(attachmentHandle).Id;
        }

        internal static int Attachment_GetFeatureID(IntPtr attachmentHandle)
        {
            return CoreHandles.Of<CoreAttachment>(attachmentHandle).FeatureId;
        }

        internal static object Attachment_GetValue(IntPtr attachmentHandle, int index)
        {
            object[] values = CoreHandles.Of<CoreAttachment>(attachmentHandle).Values;
            return index >= 0 && index < values.Length ? values[index] : null;
        }

        internal static void Attachment_Release(IntPtr attachmentHandle)
        {
            CoreHandles.Release(attachmentHandle);
        }

        #endregion
    }
}
