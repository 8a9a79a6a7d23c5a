using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.MobileServices {
	/// <summary>
	/// Represents an MobileServiceLayer of type MobileServiceLayerType.Feature.
	/// </summary>
	public class FeatureLayer : MobileServiceLayer {
		/// <summary>
		/// Columns mirror the native fields in native order, followed by one geometry column
		/// appended at the end. FidColumnIndex and GeometryColumnIndex are derived from that
		/// layout.
		/// </summary>
		private List<DataColumn> _columns;
		private ReadOnlyColumnCollection _externalColumns;
		private string _fidColumnName;
		private string _geometryColumnName;
		/// <summary>
		/// -2 means the index has not been read from the native layer yet. A negative value
		/// returned by the native layer means the layer has no subtype column.
		/// </summary>
		private int _subtypeIndex = -2;
		private CodedValueDomain _subtypes;
		/// <summary>
		/// -2 means the index has not been read from the native layer yet. A negative value
		/// returned by the native layer means the layer has no global id column.
		/// </summary>
		private int _gidIndex = -2;

		// Domains are keyed by subtype code and column name.
		private Dictionary<int, Dictionary<string, IDomain>> _domains;

		// Stores Geometry's double value which represents NaN.
		private static double TheDoubleCoreNan = BitConverter.ToDouble(BitConverter.GetBytes(9221120237041090561L), 0);

		// Stores Geometry's float value which represents NaN.
		private static float TheFloatCoreNan = BitConverter.ToSingle(BitConverter.GetBytes(2143289344), 0);

		private string _displayColumnName;
		private Renderer _renderer;

		internal FeatureLayer(MobileCache mobileCache, IntPtr nativeHandle)
			: base(mobileCache, nativeHandle) {
			// The column list must be built here. Columns, FidColumnIndex and GeometryColumnIndex
			// all read _columns, so it has to exist before any of them is used.
			CreateColumnList();
		}

		/// <summary>
		/// Gets a value indicating whether this instance has attachments.
		/// </summary>
		/// <value>
		/// <c>true</c> if this instance has attachments; otherwise, <c>false</c>.
		/// </value>
		public bool HasAttachments {
			get {
				return NativeMethods.FeatureLayer_HasAttachments(NativeHandle);
			}
		}

		#region Columns

		private void CreateColumnList() {
			int fieldCount = NativeMethods.FeatureLayer_GetFieldCount(NativeHandle);
			// The extra slot holds the geometry column that is appended after the native fields.
			_columns = new List<DataColumn>(fieldCount + 1);

			//  Load columns
			object defaultSubtypeValue = DefaultSubtypeValue;
			for (int i = 0; i < fieldCount; i++) {
				string columnName = NativeMethods.FeatureLayer_GetFieldName(NativeHandle, i);
				Type columnType = NativeMethods.FeatureLayer_GetFieldType(NativeHandle, i);

				DataColumn column = new DataColumn(columnName, columnType);

				// Load alias name
				column.Caption = NativeMethods.FeatureLayer_GetFieldAliasName(NativeHandle, i);
				// A missing alias falls back to the field name, so the caption is never empty.
				if (string.IsNullOrEmpty(column.Caption)) {
					column.Caption = columnName;
				}

				// Check if column data type is string. If so, load the MaximumLength property.
				if (columnType == typeof(string)) {
					// Only string columns carry a length. ValidateValue enforces this limit only
					// when it is greater than zero.
					column.MaxLength = NativeMethods.FeatureLayer_GetFieldMaxLength(NativeHandle, i);
				}

				// Check if allows nulls return true for all columns except the essential columns we added
				column.AllowDBNull = NativeMethods.FeatureLayer_GetIsFieldNullable(NativeHandle, i);
				column.ReadOnly = !NativeMethods.FeatureLayer_GetIsFieldEditable(NativeHandle, i);

				// Check for subtypes (we suppose there's only one)
				// if there are subtypes, subtypeIndex identifies the subtype column
				if (SubtypeColumnIndex < 0) {
					// Get default value formerly relative to subtype 0 
					column.DefaultValue =
						NativeMethods.FeatureLayer_GetFieldDefaultValue(NativeHandle, i, Convert.ToInt32(defaultSubtypeValue));
				} else if (i == SubtypeColumnIndex) {
					// The subtype column's default comes from DefaultSubtypeValue, which already
					// turns a DBNull native default into 0.
					column.DefaultValue =
						defaultSubtypeValue; // Not the core default value so we don't read it from the core level
				}
				_columns.Add(column);
			}

			// ADD essential COLUMNS
			DataColumn colGeometry = new DataColumn(GeometryColumnName, typeof(Geometry));
			// The geometry column has to be added after the native fields to keep the Count - 1
			// and Count - 2 index rules true.
			_columns.Add(colGeometry);

			// If geometry is read-only then inform the GeometryColumn of this
			if (!GeometryEditable) {
				colGeometry.ReadOnly = true;
			}
		}

		/// <summary>
		/// Gets the columns.
		/// </summary>
		/// <value>The columns.</value>
		public ReadOnlyColumnCollection Columns {
			get {
				if (_externalColumns == null) {
					// The read-only wrapper is created once over the same list. Nothing after
					// construction changes _columns.
					_externalColumns = new ReadOnlyColumnCollection(_columns);
				}
				return _externalColumns;
			}
		}

		/// <summary>
		/// Gets the type of the geometry.
		/// </summary>
		/// <value>The type of the geometry.</value>
		public GeometryType GeometryType {
			get {
				return NativeMethods.FeatureLayer_GetGeometryType(NativeHandle);
			}
		}

		#region FID Column

		/// <summary>
		/// Gets the index of the FID column.
		/// </summary>
		/// <value>The index of the FID column.</value>
		public int FidColumnIndex {
			get {
				// This assumes the last native field is the FID, because the geometry column is
				// always appended after all native fields. With 5 native fields, Columns.Count is
				// 6, so the FID index is 4 and the geometry index is 5.
				return Columns.Count - 2; // FID column is the one before the last one
			}
		}

		/// <summary>
		/// Gets the name of the FID column.
		/// </summary>
		/// <value>The name of the FID column.</value>
		public string FidColumnName {
			get {
				if ( _fidColumnName == null ) {
					_fidColumnName = NativeMethods.FeatureLayer_GetFidColumnName(NativeHandle);
				}
				return _fidColumnName;
			}
		}

		#endregion

		#region Geometry Column

		/// <summary>
		/// Gets the index of the geometry column.
		/// </summary>
		/// <value>The index of the geometry column.</value>
		public int GeometryColumnIndex {
			get {
				// CreateColumnList adds the geometry column last, so its index is always Count -
				// 1.
				return Columns.Count - 1; // Geometry column is the last one
			}
		}

		/// <summary>
		/// Gets the name of the geometry column.
		/// </summary>
		/// <value>The name of the geometry column.</value>
		public string GeometryColumnName {
			get {
				if ( _geometryColumnName == null ) {
					_geometryColumnName = NativeMethods.FeatureLayer_GetGeometryColumnName(NativeHandle);
				}
				return _geometryColumnName;
			}
		}

		#endregion

		#region GID Column

		/// <summary>
		/// Gets the index of the GID column if applicable, returns -1 otherwise.
		/// </summary>
		/// <value>
		/// The index of the GID column.
		/// </value>
		public int GlobalIdColumnIndex {
			get {
				// The native lookup runs once. After that the cached index is reused, including a
				// negative index meaning "no global id column".
				if ( _gidIndex == -2 ) {
					_gidIndex = NativeMethods.FeatureLayer_GetGidFieldIndex(NativeHandle);
				}
				return _gidIndex;
			}
		}

		/// <summary>
		/// Gets the name of the GID column or <see cref="String.Empty"></see> in case it does not exist.
		/// </summary>
		/// <value>
		/// The name of the GID column.
		/// </value>
		public string GlobalIdColumnName {
			get {
				if ( GlobalIdColumnIndex < 0 ) {
					// An empty name, not null, signals that the layer has no global id column.
					return string.Empty;
				}
				return Columns[GlobalIdColumnIndex].ColumnName;
			}
		}

		#endregion

		#region Subtype Column

		/// <summary>
		/// Gets a value indicating whether this layer has subtypes.
		/// </summary>
		/// <value><c>true</c> if [has subtypes]; otherwise, <c>false</c>.</value>
		public bool HasSubtypes {
			get {
				return ( SubtypeColumnIndex >= 0 );
			}
		}

		/// <summary>
		/// Gets the index of the column holding the subtype.
		/// </summary>
		/// <value>The index of the subtype column.</value>
		public int SubtypeColumnIndex {
			get {
				if ( _subtypeIndex == -2 ) {
					_subtypeIndex = NativeMethods.FeatureLayer_GetSubtypeFieldIndex(NativeHandle);
				}
				return _subtypeIndex;
			}
		}

		/// <summary>
		/// Gets the name of the column holding the subtype.
		/// </summary>
		/// <value>The name of the subtype column.</value>
		public string SubtypeColumnName {
			get {
				if ( SubtypeColumnIndex < 0 ) {
					return string.Empty;
				}
				return Columns[SubtypeColumnIndex].ColumnName;
			}
		}

		/// <summary>
		/// Gets the default subtype code used internally when inserting new features.
		/// </summary>
		/// <value>
		/// The default subtype code.
		/// </value>
		public object DefaultSubtypeValue {
			get {
				if ( SubtypeColumnIndex < 0 ) {
					// A layer without subtypes behaves as if every feature had subtype 0.
					// GetDomain and ValidateSubtype rely on this value.
					return 0; // A "null" subtype is considered a subtype with value 0
				}
				object defaultValue = NativeMethods.FeatureLayer_GetFieldDefaultValue(NativeHandle, SubtypeColumnIndex, 0);
				// Null values from core are NOT returned as DBNull.Value
				if ( defaultValue == DBNull.Value ) {
					//Subtype code cannot and must not be null. Default subtype code is zero
					defaultValue = 0;
				}
				return defaultValue;
			}
		}

		/// <summary>
		/// Gets the available subtypes.
		/// </summary>
		/// <returns>
		/// A table containing the supported subtypes.
		/// </returns>
		public CodedValueDomain GetSubtypes() {
			// Subtypes are read from the native layer once and then shared. Callers receive the
			// same table instance on every call.
			if ( _subtypes != null ) {
				return _subtypes;
			}

			// Callers must treat null as "layer has no subtypes".
			if ( SubtypeColumnIndex < 0 ) {
				return null;
			}

			Type columnType = NativeMethods.FeatureLayer_GetFieldType(NativeHandle, SubtypeColumnIndex);
			_subtypes = new CodedValueDomain(Name + "_Subtypes", columnType);

			IntPtr hSubtypesTable = NativeMethods.FeatureLayer_GetSubtypes(NativeHandle);
			int count = NativeMethods.CodedDomain_GetCount(hSubtypesTable);

			_subtypes.BeginLoadData();
			for ( int i = 0; i < count; i++ ) {
				DataRow row = _subtypes.NewRow();
				row[0] = NativeMethods.CodedDomain_GetCode(hSubtypesTable, i);
				string label = NativeMethods.CodedDomain_GetLabel(hSubtypesTable, i);
				if ( string.IsNullOrEmpty(label) ) {
					// A subtype without a label shows its code as text. For example, code 3 is
					// shown as "3".
					label = row[0].ToString();
				}
				row[1] = label;
				_subtypes.Rows.Add(row);
			}
			_subtypes.EndLoadData();
			// Loaded rows would otherwise stay in the Added state. This clears it so the table
			// holds no pending changes.
			_subtypes.AcceptChanges(); // Remove New state

			return _subtypes;
		}

		#endregion

		/// <summary>
		/// Gets (for internal use only) the owner feature class name, exactly as in the GeoDatabase.
		/// </summary>
		public string ServerFeatureClassName {
			get {
				return NativeMethods.FeatureLayer_GetFeatureClassName(NativeHandle);
			}
		}

		internal string ServerDefinitionExpression {
			get {
				return NativeMethods.FeatureLayer_GetServerDefinitionExpression(NativeHandle);
			}
		}

		#endregion

		/// <summary>
		/// Determines whether local data covers the specified envelope.
		/// </summary>
		/// <param name="extent">The query envelope.</param>
		/// <returns><c>true</c> if data covers the specified envelope; otherwise, <c>false</c>.</returns>
		public bool IsDataCached(Envelope extent) {
			if ( extent == null ) {
				throw new ArgumentNullException("extent");
			}
			return NativeMethods.FeatureLayer_IsDataCached(NativeHandle, extent);
		}

		/// <summary>
		/// Removes local data within the extent of the specified <see cref="Envelope">Envelope</see>. If envelope is <see langword="null" /> all data is removed.
		/// </summary>
		/// <param name="extent">The envelope.</param>
		/// <returns>The exception returned by the removal transaction.</returns>
		public override Exception RemoveData(Envelope extent) {
			RemoveFeaturesTransaction removeFeaturesTransaction = new RemoveFeaturesTransaction(this, extent);
			return removeFeaturesTransaction.Execute();
		}

		/// <summary>
		/// Calculates the missing data area for a given envelope
		/// </summary>
		/// <param name="extent">The extent.</param>
		internal Envelope[] CalculateMissingDataArea(Envelope extent) {
			if ( extent == null ) {
				throw new ArgumentNullException("extent");
			}
			IntPtr hEnvelopes = IntPtr.Zero;
			try {
				int envCount = NativeMethods.FeatureLayer_QueryMissingDataAreas(NativeHandle, ref hEnvelopes, extent);
				// Zero areas is reported as null, not as an empty array. Callers must check for
				// null.
				if ( envCount == 0 ) {
					return null;
				}
				Envelope[] envelopes = new Envelope[envCount];
				IntPtr currPointer = hEnvelopes;
				for ( int i = 0; i < envCount; i++ ) {
					envelopes[i] = new Envelope();
					Marshal.PtrToStructure(currPointer, envelopes[i]);
					// The native buffer holds envelopes packed one after another. The pointer
					// advances by the marshalled size of each envelope. For example, with a size
					// of 32 bytes, the third envelope starts 64 bytes past the start.
					currPointer = (IntPtr)( (long)(IntPtr)currPointer + Marshal.SizeOf(envelopes[i]) );
				}
				return envelopes;
			} finally {
				// The native buffer is released in every case, including when marshalling throws
				// part-way through.
				if ( hEnvelopes != IntPtr.Zero ) {
					NativeMethods.FeatureLayer_FreeMissingDataAreas(hEnvelopes);
				}
			}
		}

		#region Internal synchronization related methods

		internal override void WriteRequestHeader(BinaryWriter binaryWriter) {
			this.WriteRequestHeader(this.VersionName, binaryWriter);
		}

		internal void WriteRequestHeader(string targetVersionName, BinaryWriter binaryWriter) {
			// For older cache versions, the default Namespace is sent and compatibility with PDA is kept on the PDA.
			if ((int)this.MobileCache.CacheVersion < 13) {
				binaryWriter.Write(targetVersionName);
				base.WriteRequestHeader(binaryWriter);
			} else {
				binaryWriter.Write(targetVersionName);
				this.Workspace.WriteBinary(binaryWriter);
				binaryWriter.Write(this.ServerFeatureClassName);
				binaryWriter.Write( this.ServerDefinitionExpression );
			}
		}
		internal void WriteFieldMap(BinaryWriter binaryWriter) {
			// Older caches send no field map at all, which keeps the request layout they expect.
			if ( (int)this.MobileCache.CacheVersion < 13 ) {
				// Keep the network compatible with PDA
				return;
			}

			int count = this.Columns.Count;
			// The column count is written as a 16-bit value, so the layout assumes fewer than
			// 32768 columns.
			binaryWriter.Write((short)count);
			for ( int index = 0 ; index < count ; index++ ) {
				DataColumn c = this.Columns[index];
				binaryWriter.Write( c.ColumnName );
				if ( index == this.FidColumnIndex ) {
					// The FID column is tagged as an object id rather than by its .NET type, so
					// the server can recognise the key field.
					binaryWriter.Write( (byte)NativeFieldType.Oid );
				} else {
					binaryWriter.Write( (byte)NativeMethods.ToNativeType( c.DataType ) );
				}
			}
		}

		#endregion

		#region FeatureDataReader

		/// <summary>
		/// Gets a <see cref="FeatureDataReader">FeatureDataReader</see> based on the proposed <see cref="QueryFilter">QueryFilter</see>.
		/// </summary>
		/// <param name="filter">A filter used to query the data.</param>
		/// <param name="columns">A list with the required columns.</param>
		/// <returns>A <see cref="FeatureDataReader">FeatureDataReader</see> which is a data reader. If the filter is invalid an empty data reader is returned instead.</returns>
		public FeatureDataReader GetDataReader(QueryFilter filter, params string[] columns) {
			return GetDataReader(filter, EditState.Current, false, columns);
		}

		/// <summary>
		/// Gets a <see cref="FeatureDataReader">FeatureDataReader</see> based on the proposed <see cref="QueryFilter">QueryFilter</see>.
		/// </summary>
		/// <param name="filter">A filter used to query the data.</param>
		/// <param name="readOnly">Indicates a read only query.</param>
		/// <param name="columns">A list with the required columns.</param>
		/// <returns>A <see cref="FeatureDataReader">FeatureDataReader</see> which is a data reader. If the filter is invalid an empty data reader is returned instead.</returns>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public FeatureDataReader GetDataReader(QueryFilter filter, bool readOnly, params string[] columns) {
			return GetDataReader(filter, EditState.Current, readOnly, columns);
		}

		/// <summary>
		/// Gets a <see cref="FeatureDataReader">FeatureDataReader</see> based on the proposed <see cref="QueryFilter">QueryFilter</see>.
		/// </summary>
		/// <param name="filter">A filter used to query the data.</param>
		/// <param name="statusFilter">A value that specifies the state of the data to be included in the query.</param>
		/// <param name="columns">A list with the required columns.</param>
		/// <returns>
		/// A <see cref="FeatureDataReader">FeatureDataReader</see> which is a data reader. If the filter is invalid an empty data reader is returned instead.
		/// </returns>
		public FeatureDataReader GetDataReader(QueryFilter filter, EditState statusFilter, params string[] columns) {
			return GetDataReader(filter, statusFilter, false, columns);
		}

		/// <summary>
		/// Gets a <see cref="FeatureDataReader">FeatureDataReader</see> based on the proposed <see cref="QueryFilter">QueryFilter</see>.
		/// </summary>
		/// <param name="filter">A filter used to query the data.</param>
		/// <param name="statusFilter">A value that specifies the state of the data to be included in the query.</param>
		/// <param name="readOnly">Indicates a read only query.</param>
		/// <param name="columns">A list with the required columns.</param>
		/// <returns>
		/// A <see cref="FeatureDataReader">FeatureDataReader</see> which is a data reader. If the filter is invalid an empty data reader is returned instead.
		/// </returns>
		[EditorBrowsable(EditorBrowsableState.Never)]
		public FeatureDataReader GetDataReader(QueryFilter filter, EditState statusFilter, bool readOnly, params string[] columns) {
			FeatureDataReader dr = null;
			// NotDefined is not a queryable state. The same rule applies in GetFeatureCount and
			// GetDataTable.
			if ( statusFilter == EditState.NotDefined ) {
				throw new ArgumentOutOfRangeException("statusFilter");
			}

			try {
				dr = new FeatureDataReader(this, filter, statusFilter, columns);
				dr.ReadOnly = readOnly;
			} catch ( Exception ) {
				// If the reader was created but setting ReadOnly failed, it is disposed before the
				// exception is rethrown.
				if ( dr != null ) {
					dr.Dispose();
				}
				dr = null;
				throw;
			}
			return dr;
		}
		#endregion

		#region Method for creating core objects (attribute, geometry, etc)

		private AttributeHandle CreateCoreAttribute(object value, NativeFieldType fieldType) {
			// Both null and DBNull produce a typed native null, so the field type is kept even
			// when there is no value.
			if ( value == DBNull.Value || value == null ) {
				return NativeMethods.Attribute_CreateNull(fieldType);
			}

			switch ( fieldType ) {
				case NativeFieldType.Int16:
					return NativeMethods.Attribute_CreateInt16(Convert.ToInt16(value));
				case NativeFieldType.Int32:
					return NativeMethods.Attribute_CreateInt32(Convert.ToInt32(value));
				case NativeFieldType.Single:
					return NativeMethods.Attribute_CreateSingle(Convert.ToSingle(value));
				case NativeFieldType.Double:
					return NativeMethods.Attribute_CreateDouble(Convert.ToDouble(value));
				case NativeFieldType.String:
					return NativeMethods.Attribute_CreateString(Convert.ToString(value));
				case NativeFieldType.Date:
					return NativeMethods.Attribute_CreateDate(Convert.ToDateTime(value).ToOADate());
				case NativeFieldType.Oid:
					return NativeMethods.Attribute_CreateOid(Convert.ToInt32(value));
				case NativeFieldType.Blob: {
						// A value of the wrong runtime type is stored as null rather than
						// converted. The same applies to the Raster, Guid and GlobalID cases.
						if ( value.GetType() != typeof(byte[]) ) {
							return NativeMethods.Attribute_CreateNull(fieldType);
						}

						byte[] someBytes = (byte[])value;
						long blobId = -1;
						NativeMethods.FeatureLayer_StoreBlob(NativeHandle, ref blobId, someBytes, someBytes.Length);
						return NativeMethods.Attribute_CreateBlob(blobId);
					}
				case NativeFieldType.Raster: {
						if ( value.GetType() != typeof(System.Drawing.Bitmap) ) {
							return NativeMethods.Attribute_CreateNull(fieldType);
						}

						System.Drawing.Bitmap imgValue = value as System.Drawing.Bitmap;
						var memoryStream = new MemoryStream();
						// Bitmaps are always stored as JPEG bytes, whatever their source format.
						// The stored blob id is then wrapped as a raster attribute.
						imgValue.Save(memoryStream, System.Drawing.Imaging.ImageFormat.Jpeg);
						byte[] someJpegBytes = memoryStream.ToArray();
						long blobId = -1;
						NativeMethods.FeatureLayer_StoreBlob(NativeHandle, ref blobId, someJpegBytes, someJpegBytes.Length);
						return NativeMethods.Attribute_CreateRaster(blobId);
					}
				case NativeFieldType.Guid: {
						if ( value.GetType() != typeof(Guid) ) {
							return NativeMethods.Attribute_CreateNull(fieldType);
						}

						// The "B" format gives the braced form, e.g.
						// {XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX}, and it is upper-cased before
						// being passed to the native layer.
						return NativeMethods.Attribute_CreateGuid(( (Guid)value ).ToString("B").ToUpper());
					}
				case NativeFieldType.GlobalID: {
						if ( value.GetType() != typeof(GlobalId) ) {
							return NativeMethods.Attribute_CreateNull(fieldType);
						}

						return NativeMethods.Attribute_CreateGlobalID(( (GlobalId)value ).ToString("B").ToUpper());
					}
				default:
					return new AttributeHandle();
			}
		}

		private GeometryHandle CreateCoreGeometry(Geometry g) {
			int[] counts = g.GetPartCounts();
			double[] coords = g.GetXYArray();

			// The coordinate array interleaves x and y, so the point count is half its length. For
			// example, 3 points give 6 doubles and a count of 3.
			return NativeMethods.Geometry_Create(MobileCache.NativeHandle, g.GeometryType, counts, counts.Length, coords, coords.Length / 2);
		}

		internal void UpdateMutableFeatureValues(FeatureHandle featureHandle, FeatureDataRow feature, DataRowVersion dataRowVersion) {

			// Columns are matched by name, so a table that holds only some of the layer's columns
			// updates only those columns. Layer columns missing from the table are left unchanged.
			var featureColumns = feature.Table.Columns;
			int iCol = 0;
			int count = Columns.Count;

			while ( iCol < count ) {
				DataColumn c = Columns[iCol];
				int index = featureColumns.IndexOf(c.ColumnName);
				if ( index >= 0 ) {
					// Set the value according to the DataRowVersion requested
					UpdateMutableFeatureValue(featureHandle, iCol, feature[index, dataRowVersion]);
				}
				iCol++;
			}
		}
		internal void CopyValues( FeatureHandle targetMutableFeatureHandle , FeatureDataRecord sourceRecord ) {
			object[] values = sourceRecord.Values;
			IList<int> mappedColumns = sourceRecord.ColumnMapping;

			for ( int i = 0 ; i < values.Length ; i++ ) {
				// ColumnMapping turns the record's position i into the layer column index. The
				// native attribute index must be the layer index, not the record index.
				UpdateMutableFeatureValue( targetMutableFeatureHandle , mappedColumns[i] , values[i] );
			}
		}

		private void UpdateMutableFeatureValue(FeatureHandle featureHandle, int attributeIndex, object value) {
			// A plain null means "no value supplied" and leaves the native value unchanged. A
			// DBNull value, by contrast, is written as a native null.
			if ( value == null ) {
				return; // null values are always allowed...
			}

			// The FID is assigned by the layer, so incoming FID values are never written.
			if ( attributeIndex == FidColumnIndex ) {
				return; // We discard/ignore changes to the fid column value
			}

			// Check if this is the geometry
			if ( attributeIndex == GeometryColumnIndex ) {
				Geometry g = value as Geometry;
				using ( GeometryHandle geometryHandle = CreateCoreGeometry(g) ) {
					NativeMethods.MutableFeature_SetGeometry(featureHandle, geometryHandle);
					return;
				}
			} else {
				// The native field type, not the DataColumn type, decides how the value is
				// converted.
				NativeFieldType fieldType = NativeMethods.FeatureLayer_GetNativeFieldType(NativeHandle, attributeIndex);
				using ( AttributeHandle attHandle = CreateCoreAttribute(value, fieldType) ) {
					NativeMethods.MutableFeature_SetAttribute(featureHandle, attHandle, attributeIndex);
					return;
				}
			}
		}

		/// <summary>
		/// Writes one value in the binary form sent to the server. Nulls are encoded as in-band
		/// sentinels per type: 32767 for Int16, Int32.MaxValue for Int32, and the core NaN values
		/// for Single, Double and DateTime. Byte arrays and bitmaps are written as a uint length
		/// prefix followed by the bytes.
		/// </summary>
		internal static void WriteServerValue(BinaryWriter bw, object value, Type columnType) {
			if ( columnType == typeof(Int16) ) {
				// 32767 maps to null indicator
				if ( value == DBNull.Value || value == null )
					value = (Int16)32767;
				bw.Write(Convert.ToInt16(value));

			} else if ( columnType == typeof(Int32) ) {
				// Int32.MaxValue maps to null indicator
				if ( value == DBNull.Value || value == null )
					value = Int32.MaxValue;
				bw.Write(Convert.ToInt32(value));

			} else if ( columnType == typeof(Single) ) { // float
				// TheFloatCoreNan standard Not A Number value maps to null indicator
				if ( value == DBNull.Value || value == null )
					value = TheFloatCoreNan;
				bw.Write(Convert.ToSingle(value));

			} else if ( columnType == typeof(DateTime) ) {
				// TheDoubleCoreNan standard Not A Number value maps to null indicator
				if ( value == DBNull.Value || value == null )
					value = TheDoubleCoreNan;
				else
					value = ( (DateTime)value ).ToOADate();
				// Dates are sent as OLE Automation doubles. For example, noon on a given day has a
				// fraction of .5.
				bw.Write(Convert.ToDouble(value));

			} else if ( columnType == typeof(Double) ) {
				// TheDoubleCoreNan standard Not A Number value maps to null indicator
				if ( value == DBNull.Value || value == null )
					value = TheDoubleCoreNan;
				bw.Write(Convert.ToDouble(value));

			} else if ( columnType == typeof(String) ) {
				if ( value == DBNull.Value || value == null ) {
					bw.Write((string)null);
				} else {
					bw.Write(Convert.ToString(value));
				}
			} else if ( columnType == typeof(Guid) ) {
				if ( value == DBNull.Value || value == null ) {
					bw.Write((string)null);
				} else {
					bw.Write( ( (Guid)value ).ToString("B").ToUpper() );
				}
			} else if ( columnType == typeof(GlobalId) ) {
				if ( value == DBNull.Value || value == null ) {
					bw.Write((string)null);
				} else {
					bw.Write( ( (GlobalId)value ).ToString("B").ToUpper() );
				}
			} else if ( columnType == typeof(byte[]) ) {
				if ( value == DBNull.Value || value == null ) {
					// A null blob is sent as length 0 with no bytes, so it cannot be told apart
					// from an empty array.
					value = new byte[0];
				}
				byte[] buffer = (byte[])value;
				int nBufferSize = buffer.Length;
				bw.Write((uint)nBufferSize);
				bw.Write(buffer, 0, nBufferSize);

			} else if ( columnType == typeof(System.Drawing.Bitmap) ) {
				if ( value == DBNull.Value || value == null ) {
					// A null bitmap is sent as a zero length prefix.
					bw.Write(0U);
				} else {
					var bitmap = value as System.Drawing.Bitmap;
					using ( var stream = new MemoryStream() ) {
						// Bitmaps are re-encoded as JPEG, matching how CreateCoreAttribute stores
						// them locally.
						bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg);
						byte[] buffer = stream.ToArray();
						int nBufferSize = buffer.Length;
						bw.Write((uint)nBufferSize);
						bw.Write(buffer, 0, nBufferSize);
					}
				}
			}
		}
		#endregion

		#region Domain methods

		/// <summary>
		/// Gets the <see cref="IDomain"></see> used by the given subtype value and column name, which can be a <see cref="RangeValueDomain"></see>, <see cref="CodedValueDomain"></see> or null.
		/// </summary>
		/// <param name="subtypeValue">A valid subtype value. If null the default subtype value is used.</param>
		/// <param name="columnName">Name of the column.</param>
		/// <returns>The proper type implementing <see cref="IDomain"></see> if one is found to be set in core, null otherwise. No exception is thrown if the subtype value is invalid which is consistent with
		/// the concept of a limited but flexible enumeration of values (such closed worlds do not exist in the World!).</returns>
		public IDomain GetDomain(object subtypeValue, string columnName) {
			if ( subtypeValue == DBNull.Value ) {
				return null;
			}
			// A plain null converts to 0 here, and DBNull has already returned null above.
			int code = Convert.ToInt32(subtypeValue);
			return GetDomain(code, columnName);
		}

		/// <summary>
		/// Gets the <see cref="IDomain"></see> used by the given subtype value and column name, which can be a <see cref="RangeValueDomain"></see>, <see cref="CodedValueDomain"></see> or null.
		/// </summary>
		/// <param name="subtypeCode">A valid subtype code. If null the default subtype value is used.</param>
		/// <param name="columnName">Name of the column.</param>
		/// <returns>The proper type implementing <see cref="IDomain"></see> if one is found to be set in core, null otherwise. No exception is thrown if the subtype value is invalid which is consistent with
		/// the concept of a limited but flexible enumeration of values.</returns>
		public IDomain GetDomain(int subtypeCode, string columnName) {
			// The geometry column never has a domain. Names are compared case-insensitively.
			if ( columnName.ToUpper() == GeometryColumnName.ToUpper() ) {
				return null;
			}

			int code;
			Dictionary<string, IDomain> domainsPerSubtypeCode = null;

			// Reads all the needed domains from the core the first time this method is called
			if ( _domains == null ) {
				IList<DataColumn> columns = Columns;
				_domains = new Dictionary<int, Dictionary<string, IDomain>>();

				DataTable subtypesDataTable = GetSubtypes();
				int index = 0;
				// A layer without subtypes runs the loop once with code 0. A subtyped layer runs
				// it once per subtype row.
				while ( true ) { // We do at least one loop for the non-subtyped case
					if ( subtypesDataTable == null ) {
						code = 0;
					} else {
						code = Convert.ToInt32(subtypesDataTable.Rows[index][0]);
					}

					domainsPerSubtypeCode = new Dictionary<string, IDomain>();

					// Loop through all the columns for this layer
					for ( int i = 0; i < columns.Count; i++ ) {
						// Geometry column does not have domains associated
						if ( i == GeometryColumnIndex ) {
							continue;
						}

						IntPtr hDomain = NativeMethods.FeatureLayer_GetDomain(NativeHandle, i, code);

						// Null pointer means column has no domain
						if ( hDomain == IntPtr.Zero ) {
							continue;
						}

						// Keys are upper-cased, and the lookup below upper-cases the requested
						// name too, so matching is case-insensitive.
						string columnNameKey = columns[i].ColumnName.ToUpper();
						Type columnType = NativeMethods.FeatureLayer_GetFieldType(NativeHandle, i);
						DomainType domainType = NativeMethods.Domain_GetType(hDomain);
						string domainName = NativeMethods.Domain_GetName(hDomain);

						switch ( domainType ) {
							case DomainType.CodedDomain:
								var mCodedValueDomain = new CodedValueDomain(domainName, columnType);
								mCodedValueDomain.BeginLoadData();
								int codesCount = NativeMethods.CodedDomain_GetCount(hDomain);
								for ( int k = 0; k < codesCount; k++ ) {
									var row = mCodedValueDomain.NewRow();
									row[0] = NativeMethods.CodedDomain_GetCode(hDomain, k);
									row[1] = NativeMethods.CodedDomain_GetLabel(hDomain, k);
									mCodedValueDomain.Rows.Add(row);
								}
								// Clears the Added state of the loaded codes.
								mCodedValueDomain.AcceptChanges();
								mCodedValueDomain.EndLoadData();
								domainsPerSubtypeCode.Add(columnNameKey, mCodedValueDomain);
								break;
							case DomainType.RangeDomain:
								object min = NativeMethods.RangeDomain_GetMinValue(hDomain);
								object max = NativeMethods.RangeDomain_GetMaxValue(hDomain);

								var rangeValueDomain = new RangeValueDomain(domainName, min, max);

								domainsPerSubtypeCode.Add(columnNameKey, rangeValueDomain);
								break;
						}
					}

					// Add subtype domains
					if ( domainsPerSubtypeCode.Count > 0 ) {
						// Subtypes whose columns have no domains get no entry. The lookup then
						// finds nothing and returns null.
						_domains.Add(code, domainsPerSubtypeCode);
					}

					if ( subtypesDataTable == null ) {
						break;
					}
					index++;
					if ( index >= subtypesDataTable.Rows.Count ) {
						break;
					}
				}

			}

			// Non-subtyped layers always look up code 0, whatever code is passed in.
			code = 0;
			if ( SubtypeColumnIndex >= 0 ) {
				code = subtypeCode;
			}

			IDomain foundDomain;
			// An unknown subtype code or column name returns null instead of throwing.
			if ( _domains.TryGetValue(code, out domainsPerSubtypeCode) && domainsPerSubtypeCode.TryGetValue(columnName.ToUpper(), out foundDomain) ) {
				return foundDomain;
			}

			return null;
		}

		#endregion

		#region Edit operations

		/// <summary>
		/// Saves the edits existing in the given <see cref="FeatureDataTable">FeatureDataTable</see>.
		/// </summary>
		/// <param name="featureDataTable">A data table containing edits which need to be reflected in the data cache. Must not be <see langword="null" />.</param>
		/// <returns>Returns the number of successfully attempted edits.</returns>
		/// <exception cref="ArgumentNullException"> is thrown if <paramref name="featureDataTable" /> is <see langword="null" />.</exception>
		/// <exception cref="ArgumentException"> is thrown if <paramref name="featureDataTable" /> is not from this layer.</exception>
		/// <exception cref="InvalidOperationException"> is thrown when this layer is read-only, or in anyother unexpected situation.</exception>
		public int SaveEdits(FeatureDataTable featureDataTable) {
			// A closed cache reports zero saved edits instead of throwing.
			if ( !MobileCache.IsOpen ) {
				return 0;
			}

			if ( featureDataTable == null ) {
				throw new ArgumentNullException("featureDataTable");
			}

			if ( featureDataTable.FeatureLayer != this ) {
				throw new ArgumentException(Resources.ArgumentException_FeatureLayerDataTableMismatch);
			}

			// Perform some validations
			DataRow[] added = featureDataTable.Select("", "", DataViewRowState.Added);
			int addedCount = added.Length;
			if ( !AllowNew && addedCount > 0 ) {
				throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
			}

			DataRow[] modified = featureDataTable.Select("", "", DataViewRowState.ModifiedCurrent);
			int modifiedCount = modified.Length;
			DataRow[] deleted = featureDataTable.Select("", "", DataViewRowState.Deleted);
			int deletedCount = deleted.Length;
			if ( !AllowModify && ( modifiedCount + deletedCount > 0 ) ) {
				throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
			}

			int attemptedEdits = addedCount + modifiedCount + deletedCount;
			// A table with no pending changes returns before schema validation and without
			// starting a transaction.
			if ( attemptedEdits == 0 ) {
				return 0;
			}

			// For new features validate schema
			if ( addedCount > 0 && !featureDataTable.ValidateSchema() ) {
				throw new InvalidOperationException(Resources.InvalidOperationException_InvalidFeatureDataTableEditStructure);
			}

			FeatureDataTableTransaction transaction = new FeatureDataTableTransaction(featureDataTable);
			Exception ex = transaction.Execute();
			if ( ex != null ) {
				throw ex;
			}

			int illegalEdits = 0;
			// The return value is attempted edits minus rows still in a changed state. For
			// example, with 5 attempted edits and 1 row left Modified, the method returns 4.
			added = featureDataTable.Select("", "", DataViewRowState.Added);
			if ( added != null ) {
				illegalEdits += added.Length;
			}
			modified = featureDataTable.Select("", "", DataViewRowState.ModifiedCurrent);
			if ( modified != null ) {
				illegalEdits += modified.Length;
			}
			deleted = featureDataTable.Select("", "", DataViewRowState.Deleted);
			if ( deleted != null ) {
				illegalEdits += deleted.Length;
			}

			return ( attemptedEdits - illegalEdits );
		}

		#region Cancel individual features

		/// <summary>
		/// Cancel the edits of the specified features. If the array of fids is <see langword="null" />, all the features will be canceled.
		/// </summary>
		/// <remarks>The features deemed as <see cref="EditState">Added</see> are removed from the layer, the features with <see cref="EditState">Deleted</see> or <see cref="EditState">Modified</see> state, will be restored to their original state.</remarks>
		/// <param name="fids">A zero-sized array or <see langword="null" />.</param>
		public void CancelEdits(params int[] fids) {
			if ( !MobileCache.IsOpen ) {
				return;
			}

			// A null array cancels every edit in the layer, while an empty array cancels nothing.
			if ( fids == null ) {
				CancelAllEdits();
				return;
			}

			if ( fids.Length == 0 ) {
				return;
			}

			var ct = new CancelEditsTransaction(this, fids);
			Exception ex = ct.Execute();
			if ( ex != null ) {
				throw ex;
			}
		}

		/// <summary>
		/// Cancels the edits of the features represented by a given feature data table
		/// </summary>
		/// <remarks>The features deemed as <see cref="EditState">Added</see> are removed from the layer, the features with <see cref="EditState">Deleted</see> or <see cref="EditState">Modified</see> state, will be restored to their original state.</remarks>
		/// <param name="featureDataTable">>A data table containing edits which need to be reseted reflected in the data cache. Must not be <see langword="null" />.</param>
		/// <exception cref="ArgumentNullException"> is thrown if <paramref name="featureDataTable" /> is <see langword="null" />.</exception>
		/// <exception cref="ArgumentException"> is thrown if <paramref name="featureDataTable" /> is not from this layer.</exception>
		public void CancelEdits(FeatureDataTable featureDataTable) {
			if ( featureDataTable == null ) {
				return;
			}

			if ( !MobileCache.IsOpen ) {
				return;
			}

			if ( featureDataTable.FeatureLayer != this ) {
				throw new ArgumentException(Resources.ArgumentException_FeatureLayerDataTableMismatch, "featureDataTable");
			}

			// The table must contain the FID column, because the FIDs to cancel are read from it.
			int fidCol = featureDataTable.FidColumnIndex;
			if ( fidCol < 0 ) {
				throw new ArgumentException(Resources.ArgumentException_MissingFIDColumn, "featureDataTable");
			}

			int rowCount = featureDataTable.Rows.Count;
			if ( rowCount == 0 ) {
				return;
			}

			var fids = new int[rowCount];
			int count = 0;

			foreach ( DataRow dr in featureDataTable.Rows ) {
				if ( dr.RowState == DataRowState.Deleted ) {
					// A deleted row's current values cannot be read, so its FID comes from the
					// Original version.
					fids[count] = (int)dr[fidCol, DataRowVersion.Original];
				} else {
					fids[count] = (int)dr[fidCol];
				}
				count++;
			}

			var ct = new CancelEditsTransaction(this, fids);
			Exception ex = ct.Execute();
			if ( ex != null ) {
				throw ex;
			}
		}

		#endregion

		#region Cancel Edits Methods

		/// <summary>
		/// Cancels all edits.
		/// </summary>
		/// <remarks>The features deemed as <see cref="EditState">Added</see> are removed from the layer, the features with <see cref="EditState">Deleted</see> or <see cref="EditState">Modified</see> state, will be restored to their original state.</remarks>
		public void CancelAllEdits() {
			CancelAllEdits(null);
		}

		/// <summary>
		/// Cancels all edits.
		/// </summary>
		/// <remarks>The features deemed as <see cref="EditState">Added</see> are removed from the layer, the features with <see cref="EditState">Deleted</see> or <see cref="EditState">Modified</see> state, will be restored to their original state.</remarks>
		/// <param name="userState">The user state.</param>
		public void CancelAllEdits(object userState) {
			var ct = new CancelEditsTransaction(this);
			Exception ex = ct.Execute();
			if ( ex != null ) {
				throw ex;
			}
		}

		#endregion

		#region Private helper methods
		// Generate a new unique Feature identifier
		internal int GetNewFID() {
			int fid;
			// Calls on the same layer are serialised so that two callers cannot request a new
			// native FID at the same time.
			lock ( this ) {
				fid = NativeMethods.FeatureLayer_GetNewFeatureID(NativeHandle);
			}
			return fid;
		}

		internal GlobalId GetNewGlobalId() {
			GlobalId globalId;
			lock ( this ) {
				globalId = GlobalId.NewGlobalId();
			}

			return globalId;
		}

		#endregion

		#region Default and validation methods

		/// <summary>
		/// Gets the default value of a column, provided a subtype code.
		/// </summary>
		/// <param name="subtypeCode">The subtype code.</param>
		/// <param name="columnIndex">The column index.</param>
		/// <returns>
		/// the proper column default value according to the provided subtype code. If the subtype code is not supported by this layer, the method returns
		/// <see cref="DBNull.Value">DBNull.Value</see>.
		/// </returns>
		public object GetDefaultValue(int subtypeCode, int columnIndex) {
			// A name that GetDefaultValue(int, string) cannot find arrives here as -1 and is
			// rejected by this check.
			if ( ( columnIndex < 0 ) || ( columnIndex >= Columns.Count ) ) {
				throw new ArgumentOutOfRangeException("columnIndex");
			}
			// Ignore Geometry column
			if ( columnIndex == GeometryColumnIndex ) {
				return DBNull.Value;
			}
			// Ignore Fid column
			if ( columnIndex == FidColumnIndex ) {
				return DBNull.Value;
			}

			// Without subtypes, the default is read for subtype code 0.
			if ( SubtypeColumnIndex < 0 ) {
				return NativeMethods.FeatureLayer_GetFieldDefaultValue(NativeHandle, columnIndex, 0);
			}

			string errorMessage = ValidateSubtype(subtypeCode);
			// Special case: default subtype value is not valid according to our domain
			if ( !string.IsNullOrEmpty(errorMessage) ) { // returned value into a column must be DBNull.Value  
				return DBNull.Value;
			}

			return NativeMethods.FeatureLayer_GetFieldDefaultValue(NativeHandle, columnIndex, subtypeCode);
		}

		/// <summary>
		/// Gets the default value of a column by name, provided a subtype code.
		/// </summary>
		/// <param name="subtypeCode">The subtype code.</param>
		/// <param name="columnName">The column name.</param>
		/// <returns>
		/// the proper column default value according to the provided subtype code. If provided column name does not exist, then DBNull.Value is returned.
		/// </returns>
		public object GetDefaultValue(int subtypeCode, string columnName) {
			int index = -1;
			for ( int i = 0, count = Columns.Count; i < count; i++ ) {
				// The name match ignores case, the same as domain lookups.
				if ( string.Compare(Columns[i].ColumnName, columnName, true) == 0 ) {
					index = i;
					break;
				}
			}

			return GetDefaultValue(subtypeCode, index);
		}

		#endregion

		#region Label Duplication
		/// <summary>
		/// Gets or sets a value indicating whether duplicate labels are allowed. Default is <see langword="true" />.
		/// </summary>
		/// <remarks>
		/// When this is set to <see langword="false" /> and a duplicate label is detected, <see cref="FeatureDataTable.RowChanging">FeatureDataTable.RowChanging</see> are raised while inserting and updating these features.
		/// </remarks>
		/// <value>
		/// 	<c>true</c> if duplicate labels are allowed; otherwise, <c>false</c>.
		/// </value>
		public bool AllowDuplicateLabels {
			get {
				return NativeMethods.FeatureLayer_GetAllowDuplicateLabels(NativeHandle);
			}

			set {
				NativeMethods.FeatureLayer_SetAllowDuplicateLabels(NativeHandle, value);
			}
		}

		#endregion

		/// <summary>
		/// Gets the stored edit state of the feature whose FID column matches the supplied feature identifier. This method returns values different from <see cref="EditState.Current">EditState.Current</see> only if the features has been edited previously BEFORE cancel edits commited, otherwise any non-existing Fid returns non-deterministic values.
		/// </summary>
		/// <param name="fid">The FID.</param>
		public EditState GetStoredEditState(int fid) {
			return NativeMethods.FeatureLayer_GetFeatureEditState(NativeHandle, fid);
		}

        /// <summary>
        /// Gets the Name space of the layer.
        /// </summary>
        /// <value>The name space.</value>
		public string Namespace {
			get {
				return this.MobileCache.Namespace;
			}
		}

		/// <summary>
		/// Gets the number of edits. (Considering only upload).
		/// </summary>
		/// <returns>Returns the number of new / modified / deleted features. If nothing to be uploaded the method returns zero.</returns>
		public int GetEditsCount() {
			// A layer that cannot be edited always reports zero, without querying the edit counts.
			if ( !Editable ) {
				return 0;
			}

			int count = 0;
			count += GetFeatureCount(EditState.Deleted);
			count += GetFeatureCount(EditState.Modified);
			count += GetFeatureCount(EditState.Added);

			return count;
		}

		/// <summary>
		/// Indicates whether the specific <see cref="MobileServiceLayer">MobileServiceLayer</see> contains new records or modified records.
		/// </summary>
		/// <value>
		/// 	<c>true</c> if the specific <see cref="MobileServiceLayer">MobileServiceLayer</see> has edits; otherwise, <c>false</c>.
		/// </value>
		public override bool HasEdits {
			get {
				return NativeMethods.FeatureLayer_HasEdits(NativeHandle);
			}
		}

		/// <summary>
		/// Gets the column index that is used for display purposes.
		/// </summary>
		/// <value>The index of the display column.</value>
		public int DisplayColumnIndex {
			get {
				// The result is -1 if the display column name does not match any column.
				return Columns.IndexOf(DisplayColumnName);
			}
		}

		/// <summary>
		/// Gets the name of the column that is used for display purposes. 
		/// </summary>
		/// <value>The name of the display column.</value>
		public string DisplayColumnName {
			get {
				if ( _displayColumnName == null ) {
					_displayColumnName = NativeMethods.FeatureLayer_GetDisplayColumnName(NativeHandle);
				}
				return _displayColumnName;
			}
		}

		#region Query the different types feature counts

		/// <summary>
		/// Queries the original values (before any of the updates since the last <see cref="MobileServiceLayer.Sync">synchronization</see>), and inserts it into the provided array.
		/// </summary>
		/// <param name="record">The record.</param>
		/// <returns> the number of entries in the array.</returns>
		internal int QueryOriginalValues(FeatureDataRecord record, object[] values) {
			int fid = record.GetFid();
			using ( FeatureHandle featureHandle = NativeMethods.FeatureLayer_GetOriginalFeature(NativeHandle, fid) ) {
				// A feature with no stored original, for example one that has never been edited,
				// returns its current values.
				if ( featureHandle.IsInvalid ) {
					return record.GetValues(values);
				}

				for ( int i = 0, count = values.Length; i < count; i++ ) {
					if ( record.ColumnMapping[i] == GeometryColumnIndex ) {
						// The geometry slot is filled from the feature geometry. Every other slot
						// is mapped through ColumnMapping to the native field.
						values[i] = ExtractGeometry(featureHandle);
					} else {
						values[i] = NativeMethods.Feature_GetValue(featureHandle, record.ColumnMapping[i]);
					}
				}

			}
			return values.Length;
		}

		/// <summary>
		/// Gets the number of features in the <see cref="EditState">Current</see> state.
		/// </summary>
		/// <returns>An integer representing the count of features.</returns>
		public int GetFeatureCount() {
			// Estado original
			return NativeMethods.FeatureLayer_GetFeatureCount(NativeHandle, EditState.Current);
		}

		/// <summary>
		/// Gets the number of the features in a given state.
		/// </summary>
		/// <param name="state">The state.</param>
		/// <returns>An integer representing the count of features.</returns>
		public int GetFeatureCount(EditState state) {
			if ( state == EditState.NotDefined ) {
				throw new ArgumentOutOfRangeException("state");
			}

			return NativeMethods.FeatureLayer_GetFeatureCount(NativeHandle, state);
		}

		/// <summary>
		/// Gets the number of the features satisfying the filter provided.
		/// </summary>
		/// <param name="filter">The filter.</param>
		/// <returns>Number of features satisfying the filter provided.</returns>
		public int GetFeatureCount(QueryFilter filter) {
			int count = 0;
			// Only the FID column is requested, and matches are counted by reading every row. The
			// cost therefore grows with the number of matches.
			using ( FeatureDataReader fda = GetDataReader(filter, FidColumnName) ) {
				while ( fda.Read() ) {
					count++;
				}
			}
			return count;
		}
		#endregion

		#region Query Methods for GetDataTable
		/// <summary>
		/// Gets a <see cref="FeatureDataTable">FeatureDataTable</see> with all rows of all columns of this layer.
		/// </summary>
		/// <returns>A new instance of a <see cref="FeatureDataTable"></see> containing all rows and all columns of the layer.</returns>
		public FeatureDataTable GetDataTable() {
			return new FeatureDataTable(this);
		}

		/// <summary>
		/// Gets a <see cref="FeatureDataTable">FeatureDataTable</see> based on the proposed <see cref="QueryFilter">QueryFilter</see>.
		/// </summary>
		/// <remarks>The behavior of this method equivalent to:
		/// <code>GetDataTable(filter, EditState.Current);</code>
		/// </remarks>
		/// <param name="filter">A filter used to query the data.</param>
		/// <param name="columns">A list with the required columns.</param>
		/// <returns>A new instance of a <see cref="FeatureDataTable">FeatureDataTable</see>. The filter is validated and SQLException is thrown by core in case the syntax is invalid.</returns>
		/// <exception cref="SQLException">A <see cref="SQLException">SQLException</see> is raised if the SQL query was invalid and could not be evaluated.</exception>
		public FeatureDataTable GetDataTable(QueryFilter filter, params string[] columns) {
			return GetDataTable(filter, EditState.Current, columns);
		}

		/// <summary>
		/// Gets a <see cref="FeatureDataTable">FeatureDataTable</see> based on the proposed <see cref="QueryFilter">QueryFilter</see>.
		/// </summary>
		/// <param name="filter">A filter used to query the data.</param>
		/// <param name="state">A value that specifies the state of the data to be included in the query.</param>
		/// <param name="columns">A list with the required columns.</param>
		/// <returns>
		/// A new instance of a <see cref="FeatureDataTable">FeatureDataTable</see>. The filter is validated and SQLException is thrown by core in case the syntax is invalid.
		/// </returns>
		/// <exception cref="SQLException">A <see cref="SQLException">SQLException</see> is raised if the SQL query was invalid and could not be evaluated.</exception>
		public FeatureDataTable GetDataTable(QueryFilter filter, EditState state, params string[] columns) {
			if ( state == EditState.NotDefined ) {
				throw new ArgumentOutOfRangeException("state");
			}

			using ( FeatureDataReader dr = GetDataReader(filter, state, columns) ) {
				// The table is filled from the reader before the reader is disposed.
				return new FeatureDataTable(dr);
			}
		}
		#endregion

		/// <summary>
		/// Extracts the geometry.
		/// </summary>
		/// <param name="featureHandle">The core Feature handle.</param>
		/// <returns>
		/// The returned <see cref="Geometry">Geometry</see> type based on the layersural <see cref="GeometryType">GeometryType</see>.
		/// </returns>
		/// <exception cref="InvalidOperationException">If the geometry type is null or invalid.</exception>
		internal Geometry ExtractGeometry(FeatureHandle featureHandle) {
			using ( var featureGeometryHandle = NativeMethods.Feature_GetGeometry(featureHandle) ) {
				if ( featureGeometryHandle.IsInvalid ) {
					throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
				} else {
					// Load and set the geometry part information.
					int partCount = NativeMethods.Geometry_GetPartCount(featureGeometryHandle);
					// A geometry with no parts or no points is rejected with the same error as an
					// unsupported type.
					if ( partCount <= 0 ) {
						throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
					}

					// Load and set the points.
					int[] geoPartCount = new int[partCount];
					NativeMethods.Geometry_QueryParts(featureGeometryHandle, geoPartCount);

					var nPointsCount = NativeMethods.Geometry_GetPointCount(featureGeometryHandle);

					if ( nPointsCount <= 0 ) {
						throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
					}
					// Points come back as interleaved x and y values. For example, 4 points take 8
					// doubles.
					double[] points = new double[nPointsCount * 2];
					NativeMethods.Geometry_QueryPoints(featureGeometryHandle, points, MobileCache.NativeHandle);

					// Build Geometry Type
					switch ( GeometryType ) {
						case GeometryType.Point:
							// A point feature uses only the first coordinate pair.
							return new Point(points[0], points[1]);

						case GeometryType.Multipoint:
							return new Multipoint(new CoordinateCollection(points, 0, points.Length));
						case GeometryType.Polyline:
							return new Polyline(geoPartCount, points);
						case GeometryType.Polygon:
							return new Polygon(geoPartCount, points);
						default:
							throw new InvalidOperationException(Resources.InvalidOperationException_UnsupportedGeometryType);
					}
				}
			}
		}
		#region Extra methods - to be used with care

		/// <summary>
		/// Changes the name of the version used in this layer.
		/// </summary>
		/// <remarks>
		/// To use this method, the MobileServices.Version was set to a valid value. This method is meant to be used by System Integrators.
		/// Under normal circunstances, you do not need to call this method.
		/// </remarks>
		/// <param name="targetVersionName">The new version name. This is a version within the same replica.</param>
		public override void ChangeVersionName(string targetVersionName) {
			base.ChangeVersionName(targetVersionName);
		}

		/// <summary>
		/// Sets the default value to a given DataRow's cell or an item in an object array, based on the column type and the provided subtype code.
		/// </summary>
		/// <param name="values">The values.</param>
		/// <param name="valueIndex">Index of the value.</param>
		/// <param name="column">The column.</param>
		/// <param name="subtypeCode">The subtype code.</param>
		internal void SetDefaultValue(object values, int valueIndex, DataColumn column, int subtypeCode) {
			// values may be either a DataRow or an object array, and the default is written into
			// whichever one it is.
			var row = values as DataRow;
			var array = values as object[];
			object defaultValue = GetDefaultValue(subtypeCode, column.ColumnName);
			// A null native default is stored as DBNull so that it can go into a DataRow.
			if ( defaultValue == null ) {
				defaultValue = DBNull.Value;
			}
			if ( row != null ) {
				row[valueIndex] = defaultValue;
			} else {
				array[valueIndex] = defaultValue;
			}
		}

		internal string ValidateSubtype(object proposedValue) {
			if ( proposedValue == DBNull.Value ) {
				return Resources.InvalidOperationException_InvalidNullValue;
			}

			// A layer without subtypes accepts only subtype 0, matching DefaultSubtypeValue.
			if ( !HasSubtypes ) {
				if ( (int)proposedValue != 0 ) {
					return Resources.InvalidOperationException_InvalidSubtype;
				}
				return string.Empty;
			}
			CodedValueDomain subtypes = GetSubtypes();
			if ( !subtypes.Validate(proposedValue) ) {
				return Resources.InvalidOperationException_InvalidSubtype;
			}
			return string.Empty;
		}
		internal string ValidateGeometry(object proposedValue) {
			// Validate geometry means validating:
			// 1. not null, valid or empty
			// 2. Geometry type
			// 3. Geometry within MobileServiceLayer Extent
			if ( proposedValue == DBNull.Value ) {
				// The checks run in a fixed order, so the first failing rule decides which message
				// is returned.
				return Resources.InvalidOperationException_InvalidNullGeometry;
			}

			var g = proposedValue as Geometry;
			if ( g == null ) {
				return Resources.InvalidOperationException_InvalidNullGeometry;
			}

			if ( g.IsEmpty ) {
				return Resources.InvalidOperationException_InvalidEmptyGeometry;
			}

			if ( g.GeometryType != GeometryType ) {
				return Resources.InvalidOperationException_InvalidGeometryType;
			}

			if ( !( g.IsValid ) ) {
				return Resources.InvalidOperationException_InvalidGeometry;
			}

			// The geometry's extent must lie inside the whole cache extent.
			if ( !( g.GetExtent().Within(MobileCache.GetExtent()) ) ) {
				return Resources.InvalidOperationException_InvalidGeometryExtent;
			}
			return string.Empty;
		}
		internal string ValidateFid(object proposedValue) {
			if ( proposedValue == null || proposedValue == DBNull.Value ) {
				return Resources.InvalidOperationException_InvalidNullValue;
			}

			if ( proposedValue.GetType() != typeof(int) ) {
				return Resources.InvalidOperationException_InvalidValueType;
			}

			return string.Empty;
		}

		internal string ValidateGlobalId(object proposedValue) {
			if ( proposedValue == null || proposedValue == DBNull.Value ) {
				return Resources.InvalidOperationException_InvalidNullValue;
			}

			if ( proposedValue.GetType() != typeof(GlobalId) ) {
				return Resources.InvalidOperationException_InvalidValueType;
			}

			return string.Empty;
		}

		private string ValidateDomain(object subtypeCode, string columnName, object proposedValue) {
			// Check domains
			IDomain domain = GetDomain(subtypeCode, columnName);
			if ( domain == null ) {
				return string.Empty;
			}

			if ( !domain.Validate(proposedValue) ) {
				return Resources.InvalidOperationException_InvalidValueDomain;
			}

			return string.Empty;
		}

		/// <summary>
		/// Returns an empty string when the value passes, and a message otherwise. The special
		/// columns are handled first: subtype, geometry, FID and global id each have their own
		/// rules. Only ordinary columns get the null, length and domain checks.
		/// </summary>
		internal string ValidateValue(object subtypeCode, string columnName, object proposedValue) {
			// Get the column from this layer
			int columnIndex = Columns.IndexOf(columnName);

			// If we don't have a column, skip validation 
			if ( columnIndex < 0 ) {
				// A name that is not a layer column passes without any check.
				return string.Empty;
			}

			// Check if we have a subtype value and validate it
			if ( columnIndex == SubtypeColumnIndex ) {
				return ValidateSubtype(proposedValue);
			}

			// Check if we have a geometry value and validate it
			if ( columnIndex == GeometryColumnIndex ) {
				return ValidateGeometry(proposedValue);
			}

			// Check if we have a FID value and validate it
			if ( columnIndex == FidColumnIndex ) {
				return ValidateFid(proposedValue);
			}

			if ( columnIndex == GlobalIdColumnIndex ) {
				return ValidateGlobalId(proposedValue);
			}

			// Check is we have a null value within a non-null column
			if ( !( Columns[columnIndex].AllowDBNull ) && ( proposedValue == DBNull.Value ) ) {
				return Resources.InvalidOperationException_InvalidNullValue;
			}

			// Check maximum character length for strings
			if ( ( Columns[columnIndex].DataType == typeof(string) ) &&
			    proposedValue != DBNull.Value &&
			    Columns[columnIndex].MaxLength > 0 &&
			    ( ( (string)proposedValue ).Length > Columns[columnIndex].MaxLength ) ) {
				// Only string columns with a positive MaxLength are checked. For example, with a
				// limit of 10, an 11-character string fails.
				return Resources.InvalidOperationException_StringColumnLength; 
			}

			// Check domains
			return ValidateDomain(subtypeCode, columnName, proposedValue);
		}

		/// <summary>
		/// Removes local data within the extent of the specified <see cref="Envelope">Envelope</see> based on an expression.
		/// </summary>
		/// <param name="extent">The envelope.</param>
		/// <param name="expression">The expression.</param>
		public Exception RemoveFeatures(Envelope extent, string expression) {
			if ( extent == null ) {
				// A null extent means the full layer extent.
				extent = GetExtent();
			}

			var removeFeaturesTransaction = new RemoveFeaturesTransaction(this, extent, expression);
			return removeFeaturesTransaction.Execute();
		}
		#endregion

		/// <summary>
		/// Gets the <see cref="Renderer">renderer</see> object created for this layer based on the core settings.
		/// </summary>
		/// <value>The renderer.</value>
		public override Renderer Renderer {
			get {
				// The renderer is built once from the native settings and the layer's scale range,
				// then reused. A renderer type not listed here leaves it null, so it is looked up
				// again on the next access.
				if ( _renderer == null ) {
					// Get scale information
					double minScale = 0.0d;
					double maxScale = 0.0d;
					NativeMethods.Layer_QueryScaleRange(NativeHandle, ref minScale, ref maxScale);

					using ( RendererHandle rendHandle = NativeMethods.FeatureLayer_GetRenderer(NativeHandle) ) {
						switch ( NativeMethods.Renderer_GetType(rendHandle) ) {
							case RendererType.Annotation:
								_renderer = new AnnotationRenderer(this, minScale, maxScale);
								break;
							case RendererType.Simple:
								_renderer = new SimpleRenderer(this, minScale, maxScale);
								break;
							case RendererType.UniqueValue:
								_renderer = new UniqueValueRenderer(this, rendHandle, minScale, maxScale);
								break;
							case RendererType.ClassBreak:
								_renderer = new ClassBreaksRenderer(this, rendHandle, minScale, maxScale);
								break;
						}
					}
				}
				return _renderer;
			}
		}

		#endregion
	}
}
