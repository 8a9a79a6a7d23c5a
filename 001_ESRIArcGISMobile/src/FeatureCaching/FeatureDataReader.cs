/*
 * Wraps a native feature cursor as a forward-only IDataReader over one feature source, with typed
 * getters and setters and in-place edits. The constructor maps the requested column names to
 * schema indexes and notes where the special columns landed in reader order. It then creates the
 * shared CurrentRecord and opens the native cursor through Reset. Read advances that cursor,
 * skipping features whose geometry fails the filter, and loads each accepted feature into
 * CurrentRecord. Insert, Update and Delete create a native writer handle on first use, and its
 * pending edits are committed by a transaction when the reader is reset, closed or disposed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Drawing;
using System.Globalization;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching;

public sealed class FeatureDataReader : IDataReader, IDisposable, IFeatureDataRecordEdit, IFeatureDataRecord, IDataRecord
{
	/// <summary>
	/// Passed to the native reader each time InitCursor opens a cursor; the constructor rejects
	/// NotDefined.
	/// </summary>
	private EditState _requestedEditState;

	/// <summary>
	/// IntPtr.Zero means no cursor is open; InitCursor only creates one when this is zero, and
	/// ReleaseHandle sets it back to zero.
	/// </summary>
	internal IntPtr ReaderNativeHandle { get; private set; }

	/// <summary>
	/// Stays zero until the first Insert, Delete or effective Update, so a non-zero value is how
	/// CommitEdits knows there are edits to flush.
	/// </summary>
	internal IntPtr WriterNativeHandle { get; private set; }

	/// <summary>
	/// One record object reused for every row: Read re-initializes it rather than creating a new
	/// one, so values read earlier are overwritten. It is null after Dispose(true).
	/// </summary>
	internal FeatureDataRecord CurrentRecord { get; private set; }

	private QueryFilter QueryFilter { get; set; }

	/// <summary>
	/// Parallel to FeatureSourceColumnMapping: reader index i shows schema column Columns[i], whose
	/// schema index is FeatureSourceColumnMapping[i].
	/// </summary>
	internal IList<SourceDataColumn> Columns { get; private set; }

	internal IList<int> FeatureSourceColumnMapping { get; private set; }

	/// <summary>
	/// This and the other special indexes are reader positions, not schema positions, and stay -1
	/// when that column is not among the reader's columns.
	/// </summary>
	public int GeometryColumnIndex { get; private set; }

	public int DisplayColumnIndex { get; private set; }

	public int FidColumnIndex { get; private set; }

	public int SubtypeColumnIndex { get; private set; }

	public int GlobalIdColumnIndex { get; private set; }

	public FeatureSource FeatureSource { get; private set; }

	/// <summary>
	/// Edits go through a native writer, so no affected-row count is tracked.
	/// </summary>
	public int RecordsAffected => -1;

	public bool IsClosed { get; private set; }

	public bool AllowNew
	{
		get
		{
			// The mapped column count must equal the schema's, which the all-columns path always
			// gives; a requested subset plus the appended FID column usually falls short. A locked
			// read also forbids new records.
			if ((FeatureSource.Schema.AllowNew && !LockedRead) && FeatureSourceColumnMapping.Count == FeatureSource.Schema.Columns.Count)
			{
				return true;
			}
			return false;
		}
	}

	public bool AllowModify
	{
		get
		{
			if (FeatureSource.Schema.AllowModify)
			{
				return !LockedRead;
			}
			return false;
		}
	}

	public EditState StoredEditState => CurrentRecord.StoredEditState;

	public int Depth => 0;

	public object this[string name] => CurrentRecord[name];

	public object this[int i] => CurrentRecord[i];

	public int FieldCount => FeatureSourceColumnMapping.Count;

	public MobileCache MobileCache => FeatureSource.MobileCache;

	[EditorBrowsable(EditorBrowsableState.Never)]
	internal uint Checksum => CurrentRecord.GetChecksum();

	/// <summary>
	/// Set before Reset in the constructor because InitCursor passes it to the native reader.
	/// </summary>
	private bool LockedRead { get; set; }

	public FeatureDataReader(FeatureSource featureSource, QueryFilter queryFilter, params string[] columnNames)
		: this(featureSource, queryFilter, EditState.Current, lockedRead: false, columnNames)
	{
	}

	internal FeatureDataReader(FeatureSource featureSource, QueryFilter queryFilter, bool lockedRead, params string[] columnNames)
		: this(featureSource, queryFilter, EditState.Current, lockedRead, columnNames)
	{
	}

	public FeatureDataReader(FeatureSource featureSource, QueryFilter queryFilter, EditState requestedEditState, params string[] columnNames)
		: this(featureSource, queryFilter, requestedEditState, lockedRead: false, columnNames)
	{
	}

	/// <summary>
	/// The order matters: special indexes are reset to -1 before mapping, CurrentRecord must exist
	/// before Reset because InitCursor initializes it, and LockedRead must be set before Reset
	/// opens the cursor.
	/// </summary>
	internal FeatureDataReader(FeatureSource featureSource, QueryFilter queryFilter, EditState requestedEditState, bool lockedRead, params string[] columnNames)
	{
		if (featureSource == null)
		{
			throw new ArgumentNullException("featureSource");
		}
		if (requestedEditState == EditState.NotDefined)
		{
			throw new ArgumentOutOfRangeException("requestedEditState");
		}
		// Removed again in Dispose, so a closed reader is not kept alive by the cache's event.
		featureSource.MobileCache.Closing += MobileCacheClosing;
		FeatureSource = featureSource;
		_requestedEditState = requestedEditState;
		// A null filter becomes an empty QueryFilter, so InitCursor and PostValidateGeometry can
		// read its properties without null checks.
		if (queryFilter == null)
		{
			QueryFilter = new QueryFilter();
		}
		else
		{
			QueryFilter = queryFilter;
		}
		InitializeSpecialColumnIndexes();
		// A null or empty name list means every schema column, in schema order.
		if (columnNames != null && columnNames.Length > 0)
		{
			MapRequestedColumns(columnNames);
		}
		else
		{
			UseAllFeatureSourceColumns();
		}
		CurrentRecord = new FeatureDataRecord(this);
		if (CurrentRecord == null)
		{
			throw new InvalidOperationException();
		}
		LockedRead = lockedRead;
		Reset();
	}

	private void MobileCacheClosing(object sender, EventArgs e)
	{
		MobileCache mobileCache = sender as MobileCache;
		// Only a MobileCache sender closes the reader; any other sender is ignored.
		if (!(mobileCache == null))
		{
			Close();
		}
	}

	private void InitializeSpecialColumnIndexes()
	{
		FidColumnIndex = -1;
		DisplayColumnIndex = -1;
		GlobalIdColumnIndex = -1;
		SubtypeColumnIndex = -1;
		GeometryColumnIndex = -1;
	}

	/// <summary>
	/// Matches each name against the schema by a case-insensitive linear search. Blank names are
	/// skipped, an unknown name throws ArgumentException, and a repeated name is mapped twice.
	/// Example: schema [OBJECTID, SHAPE, NAME] with FID at 0 and request {"name"} gives mapping [2,
	/// 0], Columns [NAME, OBJECTID] and FidColumnIndex 1.
	/// </summary>
	private void MapRequestedColumns(IList<string> columnNames)
	{
		ReadOnlyColumnCollection columns = FeatureSource.Schema.Columns;
		int count = columns.Count;
		FeatureSourceColumnMapping = new List<int>(columnNames.Count);
		Columns = new List<SourceDataColumn>(columnNames.Count);
		int i = 0;
		int readerIndex = 0;
		for (; i < columnNames.Count; i++)
		{
			string columnName = columnNames[i];
			if (string.IsNullOrEmpty(columnName))
			{
				continue;
			}
			int sourceIndex = -1;
			for (int j = 0; j < count; j++)
			{
				if (string.Compare(columnName, columns[j].ColumnName, ignoreCase: true) == 0)
				{
					sourceIndex = j;
					break;
				}
			}
			if (sourceIndex < 0)
			{
				throw new ArgumentException(ESRI.ArcGIS.Mobile.Properties.Resources.ArgumentException_InvalidColumn);
			}
			// The reader index counts only added columns, so skipped blanks leave no gap. For
			// example, {"", "NAME"} puts NAME at reader index 0.
			SetSpecialColumnIndexes(sourceIndex, readerIndex);
			FeatureSourceColumnMapping.Add(sourceIndex);
			Columns.Add(columns[sourceIndex]);
			readerIndex++;
		}
		// The FID column is appended when it was not requested, so FidColumnIndex is never -1
		// after this method, and FieldCount is then one more than the number of names given.
		if (FidColumnIndex < 0)
		{
			FidColumnIndex = Columns.Count;
			FeatureSourceColumnMapping.Add(FeatureSource.Schema.FidColumnIndex);
			Columns.Add(columns[FeatureSource.Schema.FidColumnIndex]);
		}
	}

	/// <summary>
	/// Reader index equals schema index here, so every special index matches the schema's own.
	/// </summary>
	private void UseAllFeatureSourceColumns()
	{
		ReadOnlyColumnCollection columns = FeatureSource.Schema.Columns;
		int count = columns.Count;
		FeatureSourceColumnMapping = new List<int>(count);
		Columns = new List<SourceDataColumn>(count);
		int i = 0;
		int readerIndex = 0;
		for (; i < count; i++)
		{
			SetSpecialColumnIndexes(i, readerIndex);
			FeatureSourceColumnMapping.Add(i);
			Columns.Add(columns[i]);
			readerIndex++;
		}
	}

	/// <summary>
	/// Separate ifs, not else-ifs, so one column can fill several roles when the schema gives it
	/// more than one special index.
	/// </summary>
	private void SetSpecialColumnIndexes(int columnIndex, int readerColumnIndex)
	{
		if (columnIndex == FeatureSource.Schema.GeometryColumnIndex)
		{
			GeometryColumnIndex = readerColumnIndex;
		}
		if (columnIndex == FeatureSource.Schema.DisplayColumnIndex)
		{
			DisplayColumnIndex = readerColumnIndex;
		}
		if (columnIndex == FeatureSource.Schema.FidColumnIndex)
		{
			FidColumnIndex = readerColumnIndex;
		}
		if (columnIndex == FeatureSource.Schema.SubtypeColumnIndex)
		{
			SubtypeColumnIndex = readerColumnIndex;
		}
		if (columnIndex == FeatureSource.Schema.GlobalIdColumnIndex)
		{
			GlobalIdColumnIndex = readerColumnIndex;
		}
	}

	/// <summary>
	/// Passes disposing false, so pending edits are not committed and CurrentRecord is not
	/// released, but both native handles are still freed.
	/// </summary>
	~FeatureDataReader()
	{
		Dispose(disposing: false);
	}

	/// <summary>
	/// Builds a detached record, not the current row, pre-filled with a new FID, a new global id
	/// and the default subtype; Convert.ToInt32 turns a null default into 0. AllowNew is checked
	/// before IsClosed, so a closed, non-editable reader reports the editing error.
	/// </summary>
	public FeatureDataRecord CreateRecord()
	{
		if (!AllowNew)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_FeatureSourceNonEditable);
		}
		if (IsClosed)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_ReaderClosed);
		}
		FeatureDataRecord featureDataRecord = new FeatureDataRecord(this);
		featureDataRecord.SetFid(FeatureSource.GetNewFID());
		featureDataRecord.SetGlobalId(FeatureSource.GetNewGlobalId());
		featureDataRecord.SetSubtypeCode(Convert.ToInt32(FeatureSource.Schema.DefaultSubtypeValue));
		return featureDataRecord;
	}

	/// <summary>
	/// Overwrites the default subtype set by the other overload.
	/// </summary>
	public FeatureDataRecord CreateRecord(int subtypeCode)
	{
		FeatureDataRecord featureDataRecord = CreateRecord();
		featureDataRecord.SetSubtypeCode(subtypeCode);
		return featureDataRecord;
	}

	public void Close()
	{
		Dispose(disposing: true);
	}

	/// <summary>
	/// Returns false when closed or when the native cursor is exhausted. Invalid handles are
	/// skipped, features with a null geometry or one the filter rejects are closed and skipped, and
	/// only an accepted handle and geometry are handed to CurrentRecord.
	/// </summary>
	public bool Read()
	{
		if (IsClosed)
		{
			return false;
		}
		ESRI.ArcGIS.Mobile.CoreApi.FeatureHandle featureHandle;
		Geometry geometry;
		do
		{
			if (!ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureReader_MoveNext(ReaderNativeHandle))
			{
				return false;
			}
			featureHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureReader_GetCurrentFeature(ReaderNativeHandle);
			if (featureHandle.IsInvalid)
			{
				continue;
			}
			geometry = FeatureSource.ExtractGeometry(featureHandle);
			if (PostValidateGeometry(geometry))
			{
				break;
			}
			featureHandle.Close();
		}
		while (true);
		CurrentRecord.Initialize(featureHandle, geometry);
		return true;
	}

	/// <summary>
	/// Reset always returns true, so this commits any pending edits, reopens the cursor and reads
	/// its first row.
	/// </summary>
	public bool ReadFirst()
	{
		if (!Reset())
		{
			return false;
		}
		return Read();
	}

	/// <summary>
	/// CommitEdits must come before ReleaseHandle: ReleaseHandle zeroes WriterNativeHandle, after
	/// which CommitEdits would find nothing to commit.
	/// </summary>
	public bool Reset()
	{
		if (ReaderNativeHandle != IntPtr.Zero)
		{
			CommitEdits();
			ReleaseHandle();
		}
		InitCursor();
		return true;
	}

	/// <summary>
	/// Returns early when a cursor is already open, so callers must release the handle first to
	/// apply a changed filter.
	/// </summary>
	private void InitCursor()
	{
		if (ReaderNativeHandle != IntPtr.Zero)
		{
			return;
		}
		Envelope extent = null;
		// The extent is used only for a spatial constraint that is not Disjoint, and it is clipped
		// to the cache's full extent first.
		if (QueryFilter.HasSpatialConstraint && QueryFilter.GeometricRelationship != GeometricRelationshipType.Disjoint)
		{
			extent = QueryFilter.Extent;
			extent.Clip(MobileCache.Schema.FullExtent);
		}
		string whereClause = null;
		if (QueryFilter.HasAttributeConstraint)
		{
			whereClause = QueryFilter.WhereClause;
		}
		// With no FID filter an empty array, not null, is passed to the native call.
		int[] fids;
		if (QueryFilter.HasFidFilter)
		{
			fids = new int[QueryFilter.Fids.Count];
			QueryFilter.Fids.CopyTo(fids, 0);
		}
		else
		{
			fids = new int[0];
		}
		try
		{
			ReaderNativeHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureSource_CreateFeatureReader(FeatureSource.NativeHandle, _requestedEditState, extent, whereClause, fids, LockedRead);
			if (ReaderNativeHandle == IntPtr.Zero)
			{
				throw new InvalidOperationException();
			}
		}
		catch (Exception)
		{
			throw;
		}
		// An empty handle leaves no current row until Read succeeds, and clearing IsClosed lets
		// Reset reopen a reader that was closed by Close.
		CurrentRecord.Initialize(new ESRI.ArcGIS.Mobile.CoreApi.FeatureHandle());
		IsClosed = false;
	}

	/// <summary>
	/// Deletes the feature held by CurrentRecord through the lazily created writer. The result is
	/// not checked, and the deletion is committed later by CommitEdits.
	/// </summary>
	public void Delete()
	{
		if (!AllowModify)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_FeatureSourceNonEditable);
		}
		if (IsClosed)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_ReaderClosed);
		}
		if (WriterNativeHandle == IntPtr.Zero)
		{
			WriterNativeHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureReader_GetFeatureWriter(ReaderNativeHandle);
		}
		ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureWriter_DeleteFeature(WriterNativeHandle, CurrentRecord.NativeHandle);
	}

	/// <summary>
	/// Checks run in this order: null record, AllowNew, closed reader, record owned by another
	/// reader. A record that was never changed is ignored without error.
	/// </summary>
	public void Insert(FeatureDataRecord featureDataRecord)
	{
		if (featureDataRecord == null)
		{
			throw new ArgumentNullException("featureDataRecord");
		}
		if (!AllowNew)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_FeatureSourceNonEditable);
		}
		if (IsClosed)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_ReaderClosed);
		}
		if (featureDataRecord.Reader != this)
		{
			throw new ArgumentException(ESRI.ArcGIS.Mobile.Properties.Resources.ArgumentException_RecordDoesntBelongToReader);
		}
		if (!featureDataRecord.Updated)
		{
			return;
		}
		Geometry geometry = featureDataRecord.GetGeometry();
		string errorMessage = FeatureSource.GeometryValidationErrorMessage(geometry);
		if (!string.IsNullOrEmpty(errorMessage))
		{
			throw new InvalidOperationException(errorMessage);
		}
		// Each reader column that disallows nulls is checked, and the error names its reader
		// index; for example, a null at index 2 reports 2.
		for (int i = 0; i < Columns.Count; i++)
		{
			if (!Columns[i].AllowDBNull && featureDataRecord.IsDBNull(i))
			{
				throw new ArgumentException(string.Format(ESRI.ArcGIS.Mobile.Properties.Resources.ArgumentException_InvalidNullValueForRecord, i));
			}
		}
		if (WriterNativeHandle == IntPtr.Zero)
		{
			WriterNativeHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureReader_GetFeatureWriter(ReaderNativeHandle);
		}
		// A native feature is created with the record's own FID, its values are copied in, and it
		// is added; the using block frees that handle whether or not the add succeeds.
		using (ESRI.ArcGIS.Mobile.CoreApi.FeatureHandle featureHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.MutableFeature_Create(FeatureSource.NativeHandle, featureDataRecord.GetFid()))
		{
			FeatureSource.CopyValues(featureHandle, featureDataRecord);
			if (!ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureWriter_AddFeature(WriterNativeHandle, featureHandle))
			{
				throw new InvalidOperationException();
			}
		}
		featureDataRecord.Release();
	}

	/// <summary>
	/// Does nothing unless CurrentRecord was changed. The native feature is copied, overwritten
	/// with the record's values and submitted.
	/// </summary>
	public void Update()
	{
		if (!AllowModify)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_FeatureSourceNonEditable);
		}
		if (IsClosed)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_ReaderClosed);
		}
		if (CurrentRecord.Updated)
		{
			if (WriterNativeHandle == IntPtr.Zero)
			{
				WriterNativeHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureReader_GetFeatureWriter(ReaderNativeHandle);
			}
			ESRI.ArcGIS.Mobile.CoreApi.FeatureHandle featureHandle = ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.MutableFeature_Copy(CurrentRecord.NativeHandle);
			FeatureSource.CopyValues(featureHandle, CurrentRecord);
			// On success CurrentRecord takes the modified copy; on failure the copy is closed. The
			// Updated flag is cleared either way, so a failed change is not submitted again by a
			// later call.
			if (ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureWriter_ModifyFeature(WriterNativeHandle, featureHandle))
			{
				CurrentRecord.Initialize(featureHandle);
			}
			else
			{
				featureHandle.Close();
			}
			CurrentRecord.Updated = false;
		}
	}

	/// <summary>
	/// A missing geometry always rejects the feature. QueryFilter is never null after the
	/// constructor, so in practice the filter's own check decides.
	/// </summary>
	private bool PostValidateGeometry(IGeometry geometry)
	{
		if (geometry == null)
		{
			return false;
		}
		if (QueryFilter == null)
		{
			return true;
		}
		return QueryFilter.ValidateGeometry(geometry);
	}

	public Geometry GetGeometry()
	{
		return CurrentRecord.GetGeometry();
	}

	public void SetGeometry(Geometry value)
	{
		CurrentRecord.SetGeometry(value);
	}

	public int GetSubtypeCode()
	{
		return CurrentRecord.GetSubtypeCode();
	}

	public int GetFid()
	{
		return CurrentRecord.GetFid();
	}

	public GlobalId GetGlobalId()
	{
		return CurrentRecord.GetGlobalId();
	}

	/// <summary>
	/// Only one result set exists.
	/// </summary>
	public bool NextResult()
	{
		return false;
	}

	/// <summary>
	/// Builds one schema row per reader column, including an appended FID column. Precision, scale,
	/// provider type and IsLong are fixed values rather than read from the column.
	/// </summary>
	public DataTable GetSchemaTable()
	{
		DataTable dataTable = new DataTable();
		dataTable.Locale = CultureInfo.InvariantCulture;
		dataTable.Columns.Add(SchemaTableColumn.ColumnName, typeof(string));
		dataTable.Columns.Add(SchemaTableColumn.ColumnOrdinal, typeof(int));
		dataTable.Columns.Add(SchemaTableColumn.ColumnSize, typeof(int));
		dataTable.Columns.Add(SchemaTableColumn.NumericPrecision, typeof(short));
		dataTable.Columns.Add(SchemaTableColumn.NumericScale, typeof(short));
		dataTable.Columns.Add(SchemaTableColumn.DataType, typeof(Type));
		dataTable.Columns.Add(SchemaTableColumn.ProviderType, typeof(short));
		dataTable.Columns.Add(SchemaTableColumn.IsLong, typeof(bool));
		dataTable.Columns.Add(SchemaTableColumn.AllowDBNull, typeof(bool));
		dataTable.Columns.Add(SchemaTableOptionalColumn.IsReadOnly, typeof(bool));
		dataTable.Columns.Add(SchemaTableOptionalColumn.IsRowVersion, typeof(bool));
		dataTable.Columns.Add(SchemaTableColumn.IsUnique, typeof(bool));
		dataTable.Columns.Add(SchemaTableColumn.IsKey, typeof(bool));
		dataTable.Columns.Add(SchemaTableOptionalColumn.IsAutoIncrement, typeof(bool));
		dataTable.Columns.Add(SchemaTableColumn.BaseSchemaName, typeof(string));
		dataTable.Columns.Add(SchemaTableOptionalColumn.BaseCatalogName, typeof(string));
		dataTable.Columns.Add(SchemaTableColumn.BaseTableName, typeof(string));
		dataTable.Columns.Add(SchemaTableColumn.BaseColumnName, typeof(string));
		dataTable.Columns.Add(SchemaTableOptionalColumn.DefaultValue, typeof(object));
		bool isReadOnly = false;
		bool isKey = false;
		bool isUnique = false;
		bool isAutoIncrement = false;
		for (int i = 0; i < FieldCount; i++)
		{
			DataColumn dataColumn = Columns[i];
			// FID and GlobalId columns are always reported read-only, key and unique, whatever the
			// schema column says; every other column takes its flags from the column and is never
			// a key.
			if (i == FidColumnIndex || i == GlobalIdColumnIndex)
			{
				isReadOnly = true;
				isKey = true;
				isUnique = true;
				isAutoIncrement = false;
			}
			else
			{
				isReadOnly = dataColumn.ReadOnly;
				isKey = false;
				isUnique = dataColumn.Unique;
				isAutoIncrement = dataColumn.AutoIncrement;
			}
			DataRow dataRow = dataTable.NewRow();
			dataRow[SchemaTableColumn.ColumnName] = dataColumn.ColumnName;
			// Ordinals are reported 0-based, matching GetOrdinal and the indexers.
			dataRow[SchemaTableColumn.ColumnOrdinal] = i;
			dataRow[SchemaTableColumn.ColumnSize] = dataColumn.MaxLength;
			dataRow[SchemaTableColumn.NumericPrecision] = 0;
			dataRow[SchemaTableColumn.NumericScale] = 0;
			dataRow[SchemaTableColumn.DataType] = dataColumn.DataType;
			dataRow[SchemaTableColumn.ProviderType] = -1;
			dataRow[SchemaTableColumn.IsLong] = false;
			dataRow[SchemaTableColumn.AllowDBNull] = dataColumn.AllowDBNull;
			dataRow[SchemaTableOptionalColumn.IsReadOnly] = isReadOnly;
			dataRow[SchemaTableOptionalColumn.IsRowVersion] = false;
			dataRow[SchemaTableColumn.IsUnique] = isUnique;
			dataRow[SchemaTableColumn.IsKey] = isKey;
			dataRow[SchemaTableOptionalColumn.IsAutoIncrement] = isAutoIncrement;
			dataRow[SchemaTableOptionalColumn.DefaultValue] = dataColumn.DefaultValue;
			dataTable.Rows.Add(dataRow);
		}
		return dataTable;
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public void Dispose()
	{
		Dispose(disposing: true);
		GC.SuppressFinalize(this);
	}

	/// <summary>
	/// Unsubscribes first, then closes only once: a second call finds IsClosed set and skips the
	/// commit and release. IsClosed is already true while CommitEdits runs.
	/// </summary>
	private void Dispose(bool disposing)
	{
		if (FeatureSource != null)
		{
			FeatureSource.MobileCache.Closing -= MobileCacheClosing;
		}
		if (!IsClosed)
		{
			IsClosed = true;
			if (disposing)
			{
				CommitEdits();
			}
			ReleaseHandle();
		}
		// Only the explicit dispose path releases CurrentRecord; the finalizer leaves it alone.
		if (CurrentRecord != null && disposing)
		{
			CurrentRecord.Release();
			CurrentRecord = null;
		}
	}

	/// <summary>
	/// Each handle is zeroed after release, so a second call does nothing.
	/// </summary>
	private void ReleaseHandle()
	{
		if (ReaderNativeHandle != IntPtr.Zero)
		{
			ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureReader_Release(ReaderNativeHandle);
			ReaderNativeHandle = IntPtr.Zero;
		}
		if (WriterNativeHandle != IntPtr.Zero)
		{
			ESRI.ArcGIS.Mobile.CoreApi.NativeMethods.FeatureWriter_Release(WriterNativeHandle);
			WriterNativeHandle = IntPtr.Zero;
		}
	}

	/// <summary>
	/// The writer exists only after an edit, so a zero handle means nothing to commit.
	/// </summary>
	private void CommitEdits()
	{
		if (WriterNativeHandle == IntPtr.Zero)
		{
			return;
		}
		ESRI.ArcGIS.Mobile.FeatureCaching.Transactions.FeatureDataReaderTransaction featureDataReaderTransaction = new ESRI.ArcGIS.Mobile.FeatureCaching.Transactions.FeatureDataReaderTransaction(this);
		featureDataReaderTransaction.Execute();
	}

	/// <summary>
	/// A closed reader yields null instead of throwing; the typed getters below unbox this value,
	/// so on a closed reader their casts to value types fail.
	/// </summary>
	public object GetValue(int i)
	{
		if (IsClosed)
		{
			return null;
		}
		return CurrentRecord.GetValue(i);
	}

	/// <summary>
	/// Ignored without error on a closed reader; AllowModify is checked only while open. The change
	/// stays on CurrentRecord until Update writes it.
	/// </summary>
	public void SetValue(int i, object value)
	{
		if (!IsClosed)
		{
			if (!AllowModify)
			{
				throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_FeatureSourceNonEditable);
			}
			CurrentRecord.SetValue(i, value);
		}
	}

	public int GetValues(object[] values)
	{
		if (IsClosed)
		{
			return 0;
		}
		// The whole array is cleared first, so slots past the record's field count come back null.
		Array.Clear(values, 0, values.Length);
		return CurrentRecord.GetValues(values);
	}

	/// <summary>
	/// Returns 0 on a closed reader without checking AllowModify.
	/// </summary>
	public int SetValues(object[] values)
	{
		if (IsClosed)
		{
			return 0;
		}
		if (!AllowModify)
		{
			throw new InvalidOperationException(ESRI.ArcGIS.Mobile.Properties.Resources.InvalidOperationException_FeatureSourceNonEditable);
		}
		return CurrentRecord.SetValues(values);
	}

	public bool IsDBNull(int i)
	{
		return CurrentRecord.IsDBNull(i);
	}

	public string GetName(int i)
	{
		return CurrentRecord.GetName(i);
	}

	public int GetOrdinal(string name)
	{
		return CurrentRecord.GetOrdinal(name);
	}

	public Type GetFieldType(int i)
	{
		return CurrentRecord.GetFieldType(i);
	}

	/// <summary>
	/// Returns the short CLR type name, such as "Int32" for an int column.
	/// </summary>
	public string GetDataTypeName(int i)
	{
		return GetFieldType(i).Name;
	}

	/// <summary>
	/// A direct unbox, so the stored type must match exactly: a boxed short passed here throws
	/// InvalidCastException rather than widening.
	/// </summary>
	public int GetInt32(int i)
	{
		return (int)GetValue(i);
	}

	public void SetInt32(int i, int value)
	{
		SetValue(i, value);
	}

	/// <summary>
	/// Byte arrays are read whole through GetBlob instead.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	long IDataRecord.GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
	{
		throw new NotSupportedException();
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public byte GetByte(int i)
	{
		return (byte)GetValue(i);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public void SetByte(int i, byte value)
	{
		SetValue(i, value);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public decimal GetDecimal(int i)
	{
		return (decimal)GetValue(i);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public void SetDecimal(int i, decimal value)
	{
		SetValue(i, value);
	}

	/// <summary>
	/// Direct casts, so the column must hold a byte array or a Bitmap respectively.
	/// </summary>
	public byte[] GetBlob(int i)
	{
		return (byte[])GetValue(i);
	}

	public Bitmap GetBitmap(int i)
	{
		return (Bitmap)GetValue(i);
	}

	public void SetBlob(int i, byte[] blob)
	{
		SetValue(i, blob);
	}

	public void SetBitmap(int i, Bitmap bitmap)
	{
		SetValue(i, bitmap);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public long GetInt64(int i)
	{
		return (long)GetValue(i);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public void SetInt64(int i, long value)
	{
		SetValue(i, value);
	}

	public double GetDouble(int i)
	{
		return (double)GetValue(i);
	}

	public void SetDouble(int i, double value)
	{
		SetValue(i, value);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public bool GetBoolean(int i)
	{
		return (bool)GetValue(i);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public void SetBoolean(int i, bool value)
	{
		SetValue(i, value);
	}

	/// <summary>
	/// Unlike the other getters this asks the record instead of casting GetValue.
	/// </summary>
	public Guid GetGuid(int i)
	{
		return CurrentRecord.GetGuid(i);
	}

	public void SetGuid(int i, Guid value)
	{
		SetValue(i, value);
	}

	public DateTime GetDateTime(int i)
	{
		return (DateTime)GetValue(i);
	}

	public void SetDateTime(int i, DateTime value)
	{
		SetValue(i, value);
	}

	public float GetFloat(int i)
	{
		return (float)GetValue(i);
	}

	public void SetFloat(int i, float value)
	{
		SetValue(i, value);
	}

	/// <summary>
	/// Nested readers are not supported, so this always returns null.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	public IDataReader GetData(int i)
	{
		return null;
	}

	/// <summary>
	/// Strings are read whole through GetString instead.
	/// </summary>
	[EditorBrowsable(EditorBrowsableState.Never)]
	long IDataRecord.GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
	{
		throw new NotSupportedException();
	}

	/// <summary>
	/// A null value casts to a null string; a non-string value throws InvalidCastException.
	/// </summary>
	public string GetString(int i)
	{
		return (string)GetValue(i);
	}

	public void SetString(int i, string value)
	{
		SetValue(i, value);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public char GetChar(int i)
	{
		return (char)GetValue(i);
	}

	[EditorBrowsable(EditorBrowsableState.Never)]
	public void SetChar(int i, char value)
	{
		SetValue(i, value);
	}

	public short GetInt16(int i)
	{
		return (short)GetValue(i);
	}

	public void SetInt16(int i, short value)
	{
		SetValue(i, value);
	}
}
