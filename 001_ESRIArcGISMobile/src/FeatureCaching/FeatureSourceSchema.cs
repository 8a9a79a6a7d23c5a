using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.IO;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Read-only access to the schema for a <c ref="FeatureSource"/>.
    /// This class allows you to access the various properties and capablilties
    /// of a <c ref="FeatureSource"/>.
    /// </summary>
    internal class FeatureSourceSchema: IDisposable
    {
        #region "private members"
        /// <summary>
        /// Filled on the first FullExtent read and never reset, so later reads return the same
        /// Envelope instance.
        /// </summary>
        private Envelope _fullExtent;
        private FeatureRenderer _featureRenderer;
        private List<SourceDataColumn> _columns;
        private ReadOnlyColumnCollection _readOnlyColumns = null;
        private CodedValueDomain _subtypes = null;
        private IList<LabelClass> _labelClasses = null;
        #endregion //"private members"

        #region "public members"

        /// <summary>
        /// The handle must be valid here, because CreateColumnList reads it at once. This instance
        /// then owns the handle and releases it on Dispose or finalization.
        /// </summary>
        internal FeatureSourceSchema(IntPtr nativeHandle)
        {
            this.NativeHandle = nativeHandle;
            this.Name = NativeMethods.FeatureSourceSchema_GetName(NativeHandle);
            CreateColumnList();
        }

        #endregion

        /// <summary>
        /// The finalizer path releases only the native handle. The columns are managed objects and
        /// may already have been finalized.
        /// </summary>
        ~FeatureSourceSchema()
        {
            Dispose(false);
        }

        /// <summary>
        /// The handle for this <see cref="FeatureSource"/>.
        /// </summary>
        internal IntPtr NativeHandle { get; private set; }

        /// <summary>
        /// Dispose zeroes the handle, so afterwards every guarded getter returns its fallback value
        /// instead of calling into native code.
        /// </summary>
        internal bool IsInvalid
        {
            get
            {
                return NativeHandle == IntPtr.Zero;
            }
        }

        /// <summary>
        /// The FeatureSource associated with these schema properties.
        /// </summary>
        internal FeatureSource FeatureSource { get; set; }

        /// <summary>
        /// Determines whether the layer is an Annotation layer.
        /// </summary>
        /// <remarks>
        /// If the layer is not an Annotation layer, it is not safe to cast the renderer for this layer
        /// as an <see cref="AnnotationRenderer"/>.
        /// </remarks>
        public bool IsAnnotationSource
        {
            get
            {
                if (IsInvalid)
                    return false;

                LayerType layerType = NativeMethods.FeatureSourceSchema_GetLayerType(NativeHandle);
                return (layerType == LayerType.Annotation);
            }
        }

        /// <summary>
        /// The name of this <see cref="FeatureSource"/>
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// The name of the feature class on the server.
        /// This property returns <b>String.Empty</b> if the cache isn't created using
        /// a Feature Service.
        /// </summary>
        public string ServerFeatureClassName
        {
            get
            {
                if (IsInvalid)
                    return String.Empty;

                return NativeMethods.FeatureSourceSchema_GetFeatureClassName(NativeHandle);
            }
        }

        /// <summary>
        /// The server definition expression used to create this schema.
        /// This property returns <b>String.Empty</b> if the cache isn't created using
        /// a Feature Service.
        /// </summary>
        public string ServerDefinitionExpression
        {
            get
            {
                if (IsInvalid)
                    return String.Empty;

                return NativeMethods.FeatureSourceSchema_GetDefinitionExpression(NativeHandle);
            }
        }

        /// <summary>
        /// The geometry type for features in this data source.
        /// </summary>
        public GeometryType GeometryType
        {
            get
            {
                if (IsInvalid)
                    return GeometryType.Null;

                return NativeMethods.FeatureSourceSchema_GetGeometryType(NativeHandle);
            }
        }

        /// <summary>
        /// The server layer's default transparency setting used during cache creation.
        /// Defaults to 100, indicating that the layer was not transparent during caching.
        /// </summary>
        public short DefaultTransparency
        {
            get
            {
                if (IsInvalid)
                    return 0;

                return NativeMethods.FeatureSourceSchema_GetTransparency(NativeHandle);
            }
        }
        
        /// <summary>
        /// The server layer's default visibility setting used during cache creation.
        /// Defaults to true, indicating that the layer is visible by default.
        /// </summary>
        public bool DefaultVisibility
        {
            get
            {
                if (IsInvalid)
                    return false;

                return NativeMethods.FeatureSourceSchema_GetVisibility(NativeHandle);
            }
        }

        /// <summary>
        /// The ID of the <see cref="Workspace"/> associated with this schema.
        /// </summary>
        public int WorkspaceId
        {
            get
            {
                if (IsInvalid)
                    return -1;

                return NativeMethods.FeatureSourceSchema_GetWorkspaceID(NativeHandle);
            }
        }

        /// <summary>
        /// Indicates whether this is a downloaded version.
        /// </summary>
        /// <remarks>
        /// This property always returns false if the feature service doesn't support
        /// offline editing and downloads, if the cache is created from a local geodatabase,
        /// or from a web feature service or KML service.
        /// </remarks>
        public bool IsVersioned
        {
            get
            {
                if (IsInvalid)
                    return false;

                return NativeMethods.FeatureSourceSchema_GetIsVersioned(NativeHandle);
            }
        }

        internal EditingType EditingType
        {
            get
            {
                if (IsInvalid)
                    return EditingType.NonEditable;
                return (EditingType)NativeMethods.FeatureSourceSchema_GetEditingType(NativeHandle);
            }
        }

        /// <summary>
        /// Determines if the features within this source can be edited.
        /// </summary>
        public bool Editable
        {
            // Editable and AllowModify test the same Attributes flag, so they always agree.
            get { return ((EditingType & EditingType.Attributes) > 0); }
        }

        /// <summary>
        /// Indicates if the attributes for a feature from this source can be edited.
        /// </summary>
        public bool AllowModify
        {
            get { return ((EditingType & EditingType.Attributes) > 0); }
        }

        /// <summary>
        /// Indicates if new features can be created in this layer.
        /// </summary>
        /// <remarks>
        /// Returns true if attribute editing is allowed is enabled and geometry editing is enabled.
        /// Note that this property doesn't test if the source is read-write or read-only at the Service level.
        /// </remarks>
        public bool AllowNew
        {
            // Both flags are required. Geometry editing alone does not allow new features.
            get { return ((EditingType & EditingType.Attributes) > 0 && (EditingType & EditingType.Geometry) > 0); }
        }

        /// <summary>
        /// Indicates if the geometry for a feature can be moved/edited from this source.
        /// </summary>
        public bool GeometryEditable
        {
            get { return ((EditingType & EditingType.Geometry) > 0); }
        }

        /// <summary>
        /// The extents for the features within this <see cref="FeatureSource"/>
        /// </summary>
        public Envelope FullExtent
        {
            get
            {
                if (IsInvalid)
                    return null;
                
                // The native extent is queried once. The IsInvalid check comes before the cache,
                // so a disposed schema returns null even if an extent was cached.
                if (_fullExtent == null)
                {
                    _fullExtent = new Envelope();
                    NativeMethods.FeatureSourceSchema_QueryExtent(NativeHandle, _fullExtent);
                }
                return _fullExtent;
            }
        }

        /// <summary>
        /// The maximum scale for this <see cref="FeatureSource"/>
        /// </summary>
        public double MaxScale
        {
            get
            {
                // 0.0 is the result when the schema is invalid or when the native call leaves the
                // value unchanged.
                double maxScale = 0.0;
                if (!IsInvalid)
                    NativeMethods.FeatureSourceSchema_QueryMaximumScale(NativeHandle, ref maxScale);
                return maxScale;
            }
        }

        /// <summary>
        /// The minimum scale for this <see cref="FeatureSource"/>
        /// </summary>
        public double MinScale
        {
            get
            {
                double minScale = 0.0;
                if (!IsInvalid)
                    NativeMethods.FeatureSourceSchema_QueryMinimumScale(NativeHandle, ref minScale);
                return minScale;
            }
        }

        /// <summary>
        /// The <see cref="FeatureRenderer"/> for the data source.
        /// </summary>
        public FeatureRenderer Renderer
        {
            get
            {
                // Built once and cached. An unrecognised renderer type leaves the field null, so
                // every later read queries the native schema again and returns null. The renderer
                // handle is handed to the renderer object, not released here.
                if (_featureRenderer == null)
                {
                    RendererSchemaHandle hndRendererSchema = NativeMethods.FeatureSourceSchema_GetRendererSchema(NativeHandle);
                    RendererType rendererType = NativeMethods.RendererSchema_GetType(hndRendererSchema);
                    switch (rendererType)
                    {
                        case RendererType.Annotation:
                            _featureRenderer = new AnnotationRenderer(this, hndRendererSchema);
                            break;
                        case RendererType.Simple:
                            _featureRenderer = new SimpleRenderer(this, hndRendererSchema);
                            break;
                        case RendererType.UniqueValue:
                            _featureRenderer = new UniqueValueRenderer(this, hndRendererSchema);
                            break;
                        case RendererType.ClassBreak:
                            _featureRenderer = new ClassBreaksRenderer(this, hndRendererSchema);
                            break;
                        default:
                            break;
                    }
                }
                return _featureRenderer;
            }
        }

        #region "columns"

        /// <summary>
        /// The index of the Feature ID field in the schema
        /// </summary>
        public int FidColumnIndex { get; private set; }

        /// <summary>
        /// The column name for the Feature ID.
        /// </summary>
        public string FidColumnName { get; private set; }

        /// <summary>
        /// The column index for the Subtype column.
        /// </summary>
        public int SubtypeColumnIndex { get; private set; }

        /// <summary>
        /// The column name for the Subtype column.
        /// </summary>
        public string SubtypeColumnName
        {
            get
            {
                // A negative index means the schema has no subtype field.
                if (SubtypeColumnIndex < 0)
                    return string.Empty;

                return Columns[SubtypeColumnIndex].ColumnName;
            }
        }

        /// <summary>
        /// Indicates if the schema has been configured with subtypes.
        /// </summary>
        /// <remarks>
        /// You can determine the default subtype value via <see cref="DefaultSubtypeValue"/>.
        /// </remarks>
        public bool HasSubtypes
        {
            get { return (SubtypeColumnIndex >= 0); }
        }

        /// <summary>
        /// The column index for the Global ID column.
        /// </summary>
        public int GlobalIdColumnIndex
        {
            // Looked up by name on every call rather than stored.
            get { return Columns.IndexOf(GlobalIdColumnName); }
        }

        /// <summary>
        /// The column name for the Global ID.
        /// </summary>
        public string GlobalIdColumnName { get; private set; }

        /// <summary>
        /// The column index for the Geometry column.
        /// </summary>
        public int GeometryColumnIndex
        {
            // CreateColumnList always appends the geometry column last. With 5 native fields,
            // geometry is at index 5.
            get { return Columns.Count - 1; }
        } 

        /// <summary>
        /// The column name for the Geometry column.
        /// </summary>
        public string GeometryColumnName { get; private set; }

        /// <summary>
        /// The column index for the cached Display Name
        /// </summary>
        public int DisplayColumnIndex
        {
            get { return Columns.IndexOf(DisplayColumnName); }
        }

        /// <summary>
        /// The column name for the cached Display Name
        /// </summary>
        public string DisplayColumnName { get; private set; }
        #endregion // columns

        /// <summary>
        /// The default value for the subtype field.
        /// </summary>
        /// <remarks>
        /// If the Subtype field has not been configured, this property will return the value of 0.
        /// </remarks>
        public object DefaultSubtypeValue
        {
            get 
            {
                // Without subtypes this is a boxed Int32 0, whatever type a subtype column would
                // have had.
                if (!HasSubtypes)
                    return 0;

                return Columns[SubtypeColumnIndex].DefaultValue;
            }
        }

        private void CreateColumnList()
        {
            this.FidColumnName = NativeMethods.FeatureSourceSchema_GetFeatureIDFieldName(NativeHandle);
            this.GlobalIdColumnName = NativeMethods.FeatureSourceSchema_GetGlobalIDFieldName(NativeHandle);
            // Native index used directly as a list position. This relies on columns being added in
            // native field order.
            this.SubtypeColumnIndex = NativeMethods.FeatureSourceSchema_GetSubtypeFieldIndex(NativeHandle);
            this.GeometryColumnName = NativeMethods.FeatureSourceSchema_GetGeometryFieldName(NativeHandle);
            this.DisplayColumnName = NativeMethods.FeatureSourceSchema_GetDisplayFieldName(NativeHandle);
            int columnCount = NativeMethods.FeatureSourceSchema_GetFieldSchemaCount(NativeHandle);
            // The extra slot is for the geometry column appended after the loop.
            _columns = new List<SourceDataColumn>(columnCount + 1);
            for (int fieldSchemaIndex = 0; fieldSchemaIndex < columnCount; ++fieldSchemaIndex)
            {
                SourceDataColumn schemaColumn = new SourceDataColumn(this, fieldSchemaIndex);
                _columns.Add(schemaColumn);

                // Matched case-insensitively. If no column matches, FidColumnIndex keeps its
                // default of 0.
                if (String.Compare(schemaColumn.ColumnName, this.FidColumnName, true) == 0)
                    this.FidColumnIndex = fieldSchemaIndex;
            }
            // Geometry is not a native field schema. Adding it last keeps native indices
            // 0..count-1 equal to list positions.
            _columns.Add(new SourceDataColumn(this, this.GeometryColumnName, NativeFieldType.Geometry));
        }

        /// <summary>
        /// The column definitions for this source.
        /// </summary>
        public ReadOnlyColumnCollection Columns
        {
            get
            {
                if (IsInvalid)
                    return null;
                
                // The read-only wrapper is created once over the same list.
                if (_readOnlyColumns == null)
                {
                    _readOnlyColumns = new ReadOnlyColumnCollection(_columns);
                }
                return _readOnlyColumns;
            }
        }

        /// <summary>
        /// The label classes defined in this schema.
        /// </summary>
        public IList<LabelClass> LabelClasses
        {
            get
            {
                if (IsInvalid)
                    return null;

                if (_labelClasses == null)
                {
                    // Read once and wrapped read-only, so callers cannot add or remove classes.
                    int groupCount = NativeMethods.FeatureSourceSchema_GetLabelGroupSchemaCount(NativeHandle);
                    List<LabelClass> labelClasses = new List<LabelClass>(groupCount);
                    for (int iGroup = 0; iGroup < groupCount; ++iGroup)
                    {
                        IntPtr hndLabelGroupSchema = NativeMethods.FeatureSourceSchema_GetLabelGroupSchema(NativeHandle, iGroup);
                        labelClasses.Add(new LabelClass(this, hndLabelGroupSchema));
                    }
                    _labelClasses = new ReadOnlyCollection<LabelClass>(labelClasses);
                }
                return _labelClasses;
            }
        }

        /// <summary>
        /// Returns the Domain for the subtype field
        /// </summary>
        public CodedValueDomain Subtypes
        {
            get
            {
                if (IsInvalid)
                    return null;

                // Later reads return the same table, including any changes a caller made to it.
                if (_subtypes != null)
                    return _subtypes;

                // Without a subtype field, a single entry with code 0 and label "0" stands in.
                // This matches DefaultSubtypeValue returning 0.
                if (SubtypeColumnIndex < 0)
                {
                    _subtypes = new CodedValueDomain(Name + "_Subtypes", typeof(Int32));
                    DataRow row = _subtypes.NewRow();
                    const int subtypeValue = 0;
                    // Column 0 holds the code and column 1 the label.
                    row[0] = subtypeValue;
                    row[1] = subtypeValue.ToString();
                    _subtypes.Rows.Add(row);
                    // Rows are accepted so the domain starts with no pending changes.
                    _subtypes.AcceptChanges();
                    return _subtypes;
                }


                // The code column takes the subtype column's data type.
                Type dataType = Columns[SubtypeColumnIndex].DataType;
                _subtypes = new CodedValueDomain(Name + "_Subtypes", dataType);

                // Bulk load mode must be closed by EndLoadData further down. An exception inside
                // the loop leaves it open.
                _subtypes.BeginLoadData();
                IntPtr hndSubtypeSchema = NativeMethods.FeatureSourceSchema_GetSubtypeSchema(this.NativeHandle);
                using (DomainSchemaHandle hndCodedDomainSchema = NativeMethods.SubtypeSchema_GetCodedDomainSchema(hndSubtypeSchema))
                {
                    int count = NativeMethods.CodedDomainSchema_GetCodedValueSchemaCount(hndCodedDomainSchema);
                    for (int i = 0; i < count; ++i)
                    {
                        DataRow row = _subtypes.NewRow();
                        using (CodedValueSchemaHandle hndCodedValueSchema = NativeMethods.CodedDomainSchema_GetCodedValueSchema(hndCodedDomainSchema, i))
                        {
                            row[0] = NativeMethods.CodedValueSchema_GetCode(hndCodedValueSchema);

                            string label = NativeMethods.CodedValueSchema_GetLabel(hndCodedValueSchema);
                            // An empty or null label falls back to the code's text, so code 3 gets
                            // the label "3".
                            if (string.IsNullOrEmpty(label))
                            {
                                label = row[0].ToString();
                            }
                            row[1] = label;
                        }
                        _subtypes.Rows.Add(row);
                    }
                }
                // Released only after the using block has disposed the coded domain handle, since
                // that handle depends on this one.
                NativeMethods.SubtypeSchema_Release(hndSubtypeSchema);      // hndCodedDomainSchema is owned by hndSubtypeSchema.
                _subtypes.EndLoadData();
                _subtypes.AcceptChanges();
                return _subtypes;
            }
        }

        internal void WriteFieldMap(BinaryWriter binaryWriter, CacheVersion cacheVersion)
        {
            // The two layouts differ. Old caches get a single Int32 zero, while newer ones start
            // with an Int16 count, so a reader must branch on the same version.
            if ((int)cacheVersion < 13)
            {
                // Older caches didn't support subtypes, so just write an empty field map.
                binaryWriter.Write((int)0);
                return;
            }

            int columnCount = this.Columns.Count;
            // The count includes the geometry column. It is written as Int16, so a count above
            // 32767 does not fit.
            binaryWriter.Write((Int16)columnCount);

            for (int schemaIndex = 0; schemaIndex < columnCount; ++schemaIndex)
            {
                SourceDataColumn column = this.Columns[schemaIndex];
                // Each column is written as its remote name followed by one type byte.
                binaryWriter.Write(column.RemoteColumnName);

                // the fid column is always a string since the fid could be an int64 or a GUID
                // Using a string value for the fid field on the client has little impact on memory consumption
                // on the phone.
                if (schemaIndex == FidColumnIndex)
                {
                    // Fixed code written without consulting column.DataType.
                    binaryWriter.Write((byte)NativeFieldType.Oid);
                    continue;
                }

                // The native type value is narrowed to one byte.
                binaryWriter.Write((byte)NativeMethods.ToNativeType(column.DataType));
            }
        }

        /// <summary>
        /// Releases any resources associated with this instance.
        /// </summary>
        /// <param name="disposing">
        /// true if this is called from <see cref="IDisposable.Dispose"/> to
        /// release all managed and unmanaged resources.  If false, only unmanaged
        /// resources should be released.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // Columns are disposed only on an explicit Dispose, never from the finalizer.
            if (disposing)
            {
                foreach (SourceDataColumn column in _columns)
                {
                    column.Dispose();
                }
                _columns.Clear();
            }

            if (NativeHandle != IntPtr.Zero)
            {
                NativeMethods.FeatureSourceSchema_Release(this.NativeHandle);
            }
            // A zero handle makes a second Dispose or the finalizer skip the release.
            NativeHandle = IntPtr.Zero;
        }

        #region IDisposable Members

        void IDisposable.Dispose()
        {
            Dispose(true);
            // The handle is already released, so the finalizer is not needed.
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
