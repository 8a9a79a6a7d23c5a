using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.CoreApi;


namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Provides a means for reading a forward, read-only sequence of feature data records from the table
    /// underlying the FeatureLayer.
    /// </summary>
    /// <remarks>
    /// FeatureDataReader is intentionally modeled after <see cref="System.Data.SqlClient.SqlDataReader"/> even though 
    /// FeatureDataReader is not a true implementation of <see cref="System.Data.IDataReader"/>.  Similar methods and 
    /// properties of FeatureDataReader may be used in much the same way as these on <see cref="System.Data.SqlClient.SqlDataReader"/>.  
    /// Where FeatureDataReader differs, we explicitly call these out.
    /// </remarks>
    /// <example>
    /// This sample shows how to use the FeatureDataReader class.
    /// <code source="..\MobileServices_Examples\CS\QueryMobileCacheExamples.cs" region="Query_FeatureLayer_attributes" lang="cs" />
    /// <code source="..\MobileServices_Examples\VB\QueryMobileCacheExamples.vb" region="Query_FeatureLayer_attributes" lang="vb" />
    /// </example>
    public sealed class FeatureDataReader : IDataReader, IFeatureDataRecordEdit
    {

        #region Private Members

        /// <summary>
        /// Edit-state selector handed to the native reader each time the cursor is opened. It never
        /// changes for the life of this reader.
        /// </summary>
        private EditState _requestedEditState;

        /// <summary>
        /// Native handles, with IntPtr.Zero meaning not open. The writer is obtained from the
        /// reader on the first SQLite-backed edit, and ReleaseHandle frees both together.
        /// </summary>
        private IntPtr m_readerNativeHandle = IntPtr.Zero;
        private IntPtr m_writerNativeHandle = IntPtr.Zero;

        private bool m_readOnly;

        private FeatureDataRecord m_currentRecord;

        private QueryFilter m_queryFilter;

        private IList<DataColumn> m_columns;
        private IList<Int32> m_featureLayerColumnIndex;

        /// <summary>
        /// Ordinals within this reader's column list, not the layer's. A value of -1 means the
        /// column is not among the reader's columns.
        /// </summary>
        private Int32 m_geometryColumnIndex = -1;
        private Int32 m_displayColumnIndex = -1;
        private Int32 m_fidColumnIndex = -1;
        private Int32 m_subtypeColumnIndex = -1;
        private Int32 m_globalIdColumnIndex = -1;

        private FeatureLayer m_featureLayer;

        private bool m_isClosed = false;

        #endregion

        /// <summary>
        /// Order matters here. CurrentRecord must exist before Reset, because opening the cursor
        /// clears it through Initialize. A null FeatureLayer throws before the Closing handler is
        /// attached.
        /// </summary>
        internal FeatureDataReader(FeatureLayer featureLayer, QueryFilter queryFilter, EditState requestedEditState, IList<string> columnNames)
        {
            if (featureLayer == null)
            {
                throw new ArgumentNullException("featureLayer");
            }

            // Closing the cache closes this reader, so no native handle outlives the cache.
            // Dispose detaches the handler again.
            featureLayer.MobileCache.Closing += new EventHandler(MobileCache_Closing);            

            // Cache a reference to the original FeatureLayer
            this.FeatureLayer = featureLayer;

            this._requestedEditState = requestedEditState;

            // Cache a copy of the original FeatureLayerQueryFilter so that it can be applied post-native validation
            if (queryFilter == null)
            {
                // A null filter becomes an empty QueryFilter, so InitCursor can read its flags
                // directly.
                this.QueryFilter = new QueryFilter();
            }
            else
            {
                this.QueryFilter = queryFilter; 
            }

            // All five special ordinals start at -1, and the mapping pass below overwrites only
            // those that are present.
            InitializeSpecialColumnIndexes();

            // A null or empty list means every layer column, in layer order.
            if (columnNames != null && columnNames.Count > 0)
            {
                MapRequestedColumns(columnNames);
            }
            else
            {
                UseAllFeatureLayerColumns();
            }

            this.CurrentRecord = new FeatureDataRecord(this);

            if (this.CurrentRecord == null) throw new InvalidOperationException();

            // No handle is open yet, so Reset goes straight to InitCursor and opens the native
            // cursor.
            Reset();
        }


        /// <summary>
        /// Acts only when the sender is a MobileCache; any other sender is ignored.
        /// </summary>
        private void MobileCache_Closing(
            object sender,
            EventArgs e)
        {
            MobileCache mc = sender as MobileCache;
            if(mc == null)
                return;

            Close();
        }

        private void InitializeSpecialColumnIndexes()
        {
            this.FidColumnIndex = -1;
            this.DisplayColumnIndex = -1;
            this.GlobalIdColumnIndex = -1;
            this.SubtypeColumnIndex = -1;
            this.GeometryColumnIndex = -1;
        }

        /// <summary>
        /// Builds the map from reader ordinal to layer ordinal for the requested names. Names match
        /// case-insensitively, and an unknown name throws ArgumentException. A name given twice
        /// gets two reader columns, and a special ordinal then points at the later one. Example:
        /// layer columns [FID, SHAPE, NAME] with the FID at 0, and a request for ["name", "shape"],
        /// give mapping [2, 1] and GeometryColumnIndex 1. The FID is then appended, so
        /// FidColumnIndex is 2 and the mapping becomes [2, 1, 0].
        /// </summary>
        private void MapRequestedColumns(IList<string> columnNames)
        {
            ReadOnlyColumnCollection availableFeatureLayerColumns = this.FeatureLayer.Columns;
            Int32 currentColumnCount = availableFeatureLayerColumns.Count;

            this.FeatureLayerColumnMapping = new List<Int32>(columnNames.Count);
            this.Columns = new List<DataColumn>(columnNames.Count);

            // Map the specified set of columnNames to their ordinal in the underlying feature layer
            for (Int32 i = 0, readerColumnIndex = 0; i < columnNames.Count; i++)
            {
                string name = columnNames[i];
                // Skipped entries do not advance readerColumnIndex, so reader ordinals stay
                // contiguous.
                if (String.IsNullOrEmpty(name))
                {
                    continue;
                }

                Int32 columnIndex = -1;

                // Linear scan. If layer names differ only by case, the first match wins.
                for (Int32 j = 0; j < currentColumnCount; j++)
                {
                    if (String.Compare(name, availableFeatureLayerColumns[j].ColumnName, true) == 0)
                    {
                        columnIndex = j;
                        break;
                    }
                }

                if (columnIndex < 0)
                {
                    throw new ArgumentException(Resources.ArgumentException_InvalidColumn);
                }

                // Must run with the ordinal this column is about to receive, before
                // readerColumnIndex advances.
                SetSpecialColumnIndexes(columnIndex, readerColumnIndex);

                this.FeatureLayerColumnMapping.Add(columnIndex);
                Columns.Add(availableFeatureLayerColumns[columnIndex]);

                readerColumnIndex++;
            }

            // Always ensure we have the FID column available in the resulting FeatureDataRecords
            if (this.FidColumnIndex < 0)
            {
                // Force add, note FID index is not (necessarily) at the end of the records fieldcount
                this.FidColumnIndex = Columns.Count;

                // The FID's layer ordinal goes last, so FieldCount is one more than the number of
                // valid requested names. Example: a request for ["NAME"] on that three-column
                // layer yields two reader columns, so AllowNew is false.
                FeatureLayerColumnMapping.Add(this.FeatureLayer.FidColumnIndex);
                Columns.Add(availableFeatureLayerColumns[this.FeatureLayer.FidColumnIndex]);
            }

        }

        /// <summary>
        /// Identity mapping: reader ordinal i is layer ordinal i. FieldCount then equals the
        /// layer's column count, and AllowNew depends only on the layer and ReadOnly.
        /// </summary>
        private void UseAllFeatureLayerColumns()
        {
            ReadOnlyColumnCollection availableFeatureLayerColumns = this.FeatureLayer.Columns;
            Int32 currentColumnCount = availableFeatureLayerColumns.Count;

            this.FeatureLayerColumnMapping = new List<Int32>(currentColumnCount);
            this.Columns = new List<DataColumn>(currentColumnCount);

            // Provide access to the columns as they appear in the underlying FeatureLayer
            for (Int32 columnIndex = 0, readerColumnIndex = 0; columnIndex < currentColumnCount; columnIndex++)
            {
                SetSpecialColumnIndexes(columnIndex, readerColumnIndex);

                FeatureLayerColumnMapping.Add(columnIndex);
                Columns.Add(availableFeatureLayerColumns[columnIndex]);

                readerColumnIndex++;
            }            
        }

        /// <summary>
        /// Each test is independent, so a layer column that is more than one special column sets
        /// every matching ordinal.
        /// </summary>
        private void SetSpecialColumnIndexes(int columnIndex, int readerColumnIndex)
        {
            // Record the special columns indexes
            if (columnIndex == this.FeatureLayer.GeometryColumnIndex)
            {
                GeometryColumnIndex = readerColumnIndex;
            }
            if (columnIndex == this.FeatureLayer.DisplayColumnIndex)
            {
                DisplayColumnIndex = readerColumnIndex;
            }
            if (columnIndex == this.FeatureLayer.FidColumnIndex)
            {
                FidColumnIndex = readerColumnIndex;
            }
            if (columnIndex == this.FeatureLayer.SubtypeColumnIndex)
            {
                SubtypeColumnIndex = readerColumnIndex;
            }
            if (columnIndex == this.FeatureLayer.GlobalIdColumnIndex)
            {
                GlobalIdColumnIndex = readerColumnIndex;
            }            
        }

        /// <summary>
        /// The finalizer path releases the native handles but never commits queued writer edits.
        /// Only Close or Dispose commits.
        /// </summary>
        ~FeatureDataReader()
        {
            Dispose(false);
        }


        internal IntPtr ReaderNativeHandle
        {
            get
            {
                return m_readerNativeHandle;
            }

            private set
            {
                m_readerNativeHandle = value;
            }
        }

        internal IntPtr WriterNativeHandle
        {
            get
            {
                return m_writerNativeHandle;
            }

            private set
            {
                m_writerNativeHandle = value;
            }
        }

        /// <summary>
        /// Creates and returns a new FeatureDataRecord without inserting it into the underlying FeatureLayer.  The record can 
        /// later be added to the underlying FeatureLayer by calling one of the FeatureDataReader.Insert() overloads.
        /// </summary>
        /// <returns>A new FeatureDataRecord that can be populated, then added into the FeatureLayer using one of the 
        /// FeatureDataReader.Insert() overloads.</returns>
        /// <exception cref="InvalidOperationException">The underlying FeatureLayer is non-editable or filters data columns.</exception> 
        public FeatureDataRecord CreateRecord()
        {
            // AllowNew is false whenever the reader exposes fewer columns than the layer, so a
            // reader over a column subset cannot create records. This check comes before the
            // closed check.
            if (!this.AllowNew)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
            }

            if (this.IsClosed)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_ReaderClosed);
            }

            // The record is only bound to this reader. It is not in the layer until Insert
            // succeeds.
            FeatureDataRecord newFeatureDataRecord = new FeatureDataRecord(this);

            // Initialize the useful identifiers, so the feature can be used separately from an edit sketch
            newFeatureDataRecord.SetFid(this.FeatureLayer.GetNewFID());
            newFeatureDataRecord.SetGlobalId(this.FeatureLayer.GetNewGlobalId());
            // DefaultSubtypeValue goes through Convert.ToInt32, so it must be convertible to
            // Int32.
            newFeatureDataRecord.SetSubtypeCode(Convert.ToInt32(this.FeatureLayer.DefaultSubtypeValue));

            return newFeatureDataRecord;
        }

        /// <summary>
        /// Creates and returns a new FeatureDataRecord with the <paramref name="subtypeCode"/> assigned. 
        /// The record can later be added to the underlying FeatureLayer by calling one of the FeatureDataReader.Insert() overloads.
        /// </summary>
        /// <param name="subtypeCode"></param>
        /// <returns>A new FeatureDataRecord that can be populated, then added into the FeatureLayer using one of the 
        /// FeatureDataReader.Insert() overloads.</returns>
        /// <exception cref="InvalidOperationException">The underlying FeatureLayer is non-editable or filters data columns.</exception>
        public FeatureDataRecord CreateRecord(int subtypeCode)
        {
            FeatureDataRecord newFeatureDataRecord = CreateRecord();
            
            // Replaces the default subtype assigned by CreateRecord().
            newFeatureDataRecord.SetSubtypeCode(subtypeCode);

            return newFeatureDataRecord;
        }

        /// <summary>
        /// Indicates the MobileService associated with the FeatureLayer.
        /// </summary>
        public MobileService MobileService
        {
            get
            {
                return FeatureLayer.MobileService;
            }
        }

        /// <summary>
        /// Indicates the MobileCache associated with the FeatureLayer.
        /// </summary>
        public MobileCache MobileCache
        {
            get
            {
                return FeatureLayer.MobileCache;
            }
        }

        
        /// <summary>
        /// The checksum of the current record.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        internal uint Checksum
        {
            get
            {
                // Reflects whichever record is current, so it changes with each Read, Update or
                // Reset.
                return CurrentRecord.GetChecksum();
            }
        }


        #region IDataReader Overrides

        /// <summary>
        /// IDataReader.Close Implementation
        /// </summary>
        public void Close()
        {
            Dispose(true);
        }

        #endregion

        /// <summary>
        /// Flag that is set during initialization if the underlying FeatureLayer does not allow modifications
        /// </summary>
        internal bool ReadOnly
        {
            get
            {
                return m_readOnly;
            }
            set
            {
                m_readOnly = value;
            }
        }

        #region IDataReader Overrides

        /// <summary>
        /// IDataReader.Read() Implementation - Advances the FeatureDataReader to the next record within the result set.
        /// </summary>
        /// <returns>true if there are more rows; otherwise false.</returns>
        public bool Read()
        {
            // A closed reader reports end of data instead of throwing.
            if (IsClosed) return false;

            // Loops until a feature passes post-validation or the native cursor runs out. When it
            // runs out, CurrentRecord still holds the last feature loaded.
            for (; ; )
            {
                if (!NativeMethods.FeatureReader_MoveNext(ReaderNativeHandle))
                {
                    return false;
                }

                // Pull the feature record into our local CurrentRecord FeatureDataRecord instance
                FeatureHandle feature = NativeMethods.FeatureReader_GetCurrentFeature(ReaderNativeHandle);
                // An invalid handle is passed over and the loop moves on to the next feature.
                if (!feature.IsInvalid)
                {
                    Geometry geometry = FeatureLayer.ExtractGeometry(feature);

                    // Apply a special (non-spatial) QueryFilter, otherwise break out w/ the current feature
                    if (!PostValidateGeometry(geometry))
                    {
                        // Rejected features are closed here because CurrentRecord never takes them
                        // over.
                        feature.Close();
                    }
                    else
                    {
                        // Only features whose geometry passed the filter reach CurrentRecord.
                        this.CurrentRecord.Initialize(feature, geometry);
                        return true;
                    }
                }
            }
        }

        #endregion


        /// <summary>
        /// There is no bookmark support.  Read()'s always return true, unless no more records exist.
        /// ReadFirst()'s are always treated by calling Reset().
        /// </summary>
        /// <returns>true if Reset() returns true.</returns>
        /// <exception cref="InvalidOperationException">The current transaction has been aborted.</exception>
        public bool ReadFirst()
        {
            // Reset either rewinds or reopens the cursor, so ReadFirst always restarts the scan
            // and returns the first matching record.
            if (!Reset()) return false;
            
            return Read();
        }


        /// <summary>
        /// There is no bookmark support, but repositions the cursor to beginning of the scan.  Importantly calling Reset()
        /// when data has been modified will force the next Read() to treat the modified records as full matches.
        /// </summary>
        /// <returns>true if the cursor was repositioned</returns>
        /// <exception cref="InvalidOperationException">The current transaction has been aborted.</exception>
        public bool Reset()
        {
            // Only an open cursor needs rewinding. With no handle, the cursor is simply opened.
            if (this.ReaderNativeHandle != IntPtr.Zero)
            {
                // Non-SQLite storage rewinds the existing native reader in place. SQLite storage
                // instead commits and opens a new reader.
                if (!MobileCache.SqliteStorage)
                {
                    NativeMethods.FeatureReader_Reset(this.ReaderNativeHandle);
                    // Clears the current record so no stale feature is visible before the next
                    // Read.
                    CurrentRecord.Initialize(new FeatureHandle());
                    IsClosed = false;
                    return true;
                }

                // Queued SQLite writer edits must be committed before the handles are freed.
                // Releasing first zeroes the writer, and CommitEdits would then do nothing. The
                // new cursor sees the modified records.
                CommitEdits();

                ReleaseHandle();
            }

            InitCursor();
            return true;
        }

        /// <summary>
        /// Opens the native reader from the stored filter. It does nothing when a handle is already
        /// open, so a fresh scan requires releasing the handle first.
        /// </summary>
        private void InitCursor()
        {
            if (ReaderNativeHandle != IntPtr.Zero) return;

            // These are our FeatureLayer semantics, but the native-side will update this filter accordingly
            Envelope extent = null;
            // A Disjoint relationship cannot be narrowed by an extent, so no extent is passed and
            // every feature is read; Read then applies the filter's geometry test. Other
            // relationships are bounded by the filter extent clipped to the cache extent.
            // GetExtent must return an Envelope here.
            if (this.QueryFilter.HasSpatialConstraint && QueryFilter.GeometricRelationship != GeometricRelationshipType.Disjoint)
            {
                extent = (Envelope)this.QueryFilter.GetExtent();
                extent.Clip(MobileCache.GetExtent());
            }                

            string whereClause = null;
            // The where clause is sent only when the filter has an attribute constraint; otherwise
            // null is passed.
            if (this.QueryFilter.HasAttributeConstraint)
            {
                whereClause = this.QueryFilter.WhereClause;
            }

            int[] fids;
            if (this.QueryFilter.HasFidFilter)
            {
                fids = new int[this.QueryFilter.FidList.Count];
                this.QueryFilter.Fids.CopyTo(fids, 0);
            }
            else
            {
                // An empty array with length 0 means no FID filtering.
                fids = new int[0];
            }

            // Open a native FeatureReader and obtain the initial "first" record, if any.
            try
            {
                this.ReaderNativeHandle = NativeMethods.FeatureLayer_CreateFeatureReader(
                    this.FeatureLayer.NativeHandle,
                    (int)this._requestedEditState,
                    extent,
                    whereClause,
                    this.QueryFilter.IgnoreCase,
                    fids,
                    fids.Length,
                    this.ReadOnly);
                // A zero handle means the native open failed, and it is raised as
                // InvalidOperationException.
                if (this.ReaderNativeHandle == IntPtr.Zero) throw new InvalidOperationException();
            }
            catch (Exception)
            {
                throw;
            }
            // The cursor starts before the first feature, so callers must Read before accessing
            // values.
            CurrentRecord.Initialize(new FeatureHandle());
            IsClosed = false;
        }

        /// <summary>
        /// Threads the deletion of the current record through the current native IFeatureReader.
        /// </summary>
        /// <remarks>
        /// MobileService changes are not committed until <see cref="FeatureDataReader.Close()"/> is called, or are immediately
        /// committed when using an EditSession with StartEditing(true).
        /// </remarks>
        /// <exception cref="InvalidOperationException">The underlying FeatureLayer is non-editable or filters data columns.</exception> 
        public void Delete()
        {
            // Permission is checked before closed state, so a non-editable layer reports that
            // error even on a closed reader.
            if (!AllowModify)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
            }
            if (IsClosed)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_ReaderClosed);
            }
            // Non-SQLite storage applies the delete at once as a transaction, and any error text
            // becomes an InvalidOperationException. SQLite storage queues it on the writer, and
            // CommitEdits commits it on Reset, Close or Dispose.
            if (!MobileCache.SqliteStorage)
            {
                FeatureDataRecordTransaction frt = new FeatureDataRecordTransaction(CurrentRecord, EditTransactionType.DeleteFeature);
                frt.Execute();
                if (!String.IsNullOrEmpty(frt.TransactionError))
                {
                    throw new InvalidOperationException(frt.TransactionError);
                }
            }
            else
            {
                // The writer is created from the current reader handle and lives until
                // ReleaseHandle.
                if (WriterNativeHandle == IntPtr.Zero)
                {
                    WriterNativeHandle = NativeMethods.FeatureReader_GetFeatureWriter(ReaderNativeHandle);
                }

                // CurrentRecord still refers to the deleted feature afterwards; call Read to move
                // on.
                NativeMethods.FeatureWriter_DeleteFeature(WriterNativeHandle, (IntPtr)CurrentRecord.NativeHandle);
            }
        }


        /// <summary>
        /// Threads new features through the current native IFeatureReader.
        /// </summary>
        /// <remarks>
        /// MobileService changes are not committed until <see cref="FeatureDataReader.Close()"/> is called, or are immediately
        /// committed when using an EditSession with StartEditing(true).
        /// </remarks>
        /// <param name="featureDataRecord"></param>
        /// <exception cref="InvalidOperationException">The underlying FeatureLayer is non-editable or filters data columns.</exception> 
        /// <exception cref="ArgumentException">The specified FeatureDataRecord does not belong to this FeatureDataReader instance.</exception> 
        public void Insert(FeatureDataRecord featureDataRecord)
        {
            if (featureDataRecord == null)
            {
                throw new ArgumentNullException("featureDataRecord");
            }

            if (!AllowNew)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
            }

            if (IsClosed)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_ReaderClosed);
            }

            // Only records created by this reader are accepted.
            if (featureDataRecord.Reader != this)
            {
                throw new ArgumentException(Resources.ArgumentException_RecordDoesntBelongToReader);
            }

            // A record with no changes is silently ignored. Unlike after a successful insert, it
            // is not disposed.
            if (!featureDataRecord.Updated)
            {
                return;
            }

            Geometry geometry = featureDataRecord.GetGeometry();
            // A null or empty message means the geometry is acceptable. Any other text becomes the
            // exception message.
            string invalidGeometryResult = FeatureLayer.ValidateGeometry(geometry);

            if (!String.IsNullOrEmpty(invalidGeometryResult))
            {
                throw new InvalidOperationException(invalidGeometryResult);
            }

            // Every non-nullable column must hold a value, and the error message names the
            // offending ordinal.
            for (Int32 i = 0; i < this.Columns.Count; i++)
            {
                if (!Columns[i].AllowDBNull)
                {
                    // Explicit use of field indexes here is more natural since it matches the underlying FeatureLayer
                    if (featureDataRecord.IsDBNull(i))
                    {
                        throw new ArgumentException(String.Format(Resources.ArgumentException_InvalidNullValueForRecord, i));
                    }
                }
            }

            if (!MobileCache.SqliteStorage)
            {
                FeatureDataRecordTransaction frt = new FeatureDataRecordTransaction(featureDataRecord, EditTransactionType.AddNewFeature);
                frt.Execute();
                if (!String.IsNullOrEmpty(frt.TransactionError))
                {
                    throw new InvalidOperationException(frt.TransactionError);
                }
            }
            else
            {
                if (WriterNativeHandle == IntPtr.Zero)
                {
                    WriterNativeHandle = NativeMethods.FeatureReader_GetFeatureWriter(ReaderNativeHandle);
                }

                // Create a new FeatureHandle and copy over the modified attributes
                using (FeatureHandle mutableFeature = NativeMethods.MutableFeature_Create(FeatureLayer.NativeHandle, featureDataRecord.GetFid()))
                {
                    // The new feature keeps the FID that CreateRecord assigned. The using block
                    // closes this handle whether or not the add succeeds.
                    FeatureLayer.CopyValues(mutableFeature, featureDataRecord);

                    // Append the new FeatureHandle through the FeatureWriter
                    if (!NativeMethods.FeatureWriter_AddFeature(WriterNativeHandle, (IntPtr)mutableFeature))
                    {
                        throw new InvalidOperationException();
                    }
                }
            }

            // After a successful insert the record is disposed and must not be reused. If any step
            // above throws, the record stays undisposed.
            featureDataRecord.Dispose();
        }


        /// <summary>
        /// Threads an update to the current native IFeatureReader.  FeatureDataReader.Update() corresponds
        /// to calling <see cref="IUpdateableFeatureReader.ModifyFeature()"/> on the native side.  Since you 
        /// cannot alter the data columns in a FeatureDataReader, modifications are limited to updating feature
        /// valued record data/attributes.
        /// </summary>
        /// <remarks>
        /// MobileService changes are not committed until <see cref="FeatureDataReader.Close()"/> is called, or are immediately
        /// committed when using an EditSession with StartEditing(true).
        /// </remarks>
        /// <exception cref="InvalidOperationException">The underlying FeatureLayer is non-editable or filters data columns.</exception> 
        public void Update()
        {
            // Only the current record can be updated. As in Delete, permission is checked before
            // closed state.
            if (!AllowModify)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
            }
            if (IsClosed)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_ReaderClosed);
            }

            // Nothing is written when no value has changed since the last Read or Update.
            if (!CurrentRecord.Updated)
            {
                return;
            }

            // Same storage split as Delete: an immediate transaction, or an edit queued on the
            // writer.
            if (!MobileCache.SqliteStorage)
            {
                FeatureDataRecordTransaction frt = new FeatureDataRecordTransaction(CurrentRecord, EditTransactionType.ModifyFeature);
                frt.Execute();
                if (!String.IsNullOrEmpty(frt.TransactionError))
                {
                    throw new InvalidOperationException(frt.TransactionError);
                }
            }
            else
            {
                if (WriterNativeHandle == IntPtr.Zero)
                {
                    WriterNativeHandle = NativeMethods.FeatureReader_GetFeatureWriter(ReaderNativeHandle);
                }

                // Create a new FeatureHandle and copy over the modified attributes
                FeatureHandle mutableFeature = NativeMethods.MutableFeature_Copy((IntPtr)CurrentRecord.NativeHandle);
                // Values are copied onto a copy of the current native feature, leaving the
                // original untouched until the modify succeeds.
                FeatureLayer.CopyValues(mutableFeature, CurrentRecord);

                // Update the FeatureHandle through the FeatureWriter
                if (NativeMethods.FeatureWriter_ModifyFeature(WriterNativeHandle, (IntPtr)mutableFeature))
                {
                    // Shift the new mutable feature into the CurrentRecord, which will be Released when we set the next Feature (or Disposed)
                    CurrentRecord.Initialize(mutableFeature);
                }
                else
                {
                    // On failure only the copy is closed, and CurrentRecord keeps its original
                    // feature.
                    mutableFeature.Close();
                }
            }

            // Cleared on both storage paths, so a repeated Update with no new changes does
            // nothing.
            CurrentRecord.Updated = false;
        }

        #region Properties

        /// <summary>
        /// Indicates the current/active FeatureDataRecord
        /// </summary>
        internal FeatureDataRecord CurrentRecord
        {
            get
            {
                return m_currentRecord;
            }
            private set
            {
                m_currentRecord = value;
            }
        }

        /// <summary>
        /// The orginal FeatureLayerQueryFilter that was specified
        /// </summary>
        private QueryFilter QueryFilter
        {
            get
            {
                return m_queryFilter;
            }
            set
            {
                m_queryFilter = value;
            }
        }

        /// <summary>
        /// Provided to support FeatureDataReader's validation for true non-spatial criteria.
        /// </summary>
        /// <param name="geometry"></param>
        /// <returns></returns>
        private bool PostValidateGeometry(IGeometry geometry)
        {
            // Features without geometry never pass, so Read never returns them.
            if (geometry == null)
            {
                return false;
            }

            // Applies the filter's own geometry test to each candidate the native reader returns.
            return (this.QueryFilter != null ? this.QueryFilter.ValidateGeometry(geometry) : true);
        }

        #endregion

        internal IList<DataColumn> Columns
        {
            get
            {
                return m_columns;
            }

            private set
            {
                m_columns = value;
            }
        }

        /// <summary>
        /// Maps the FeatureDataRecord columns to their corresponding underlying FeatureLayer column indexes
        /// </summary>
        internal IList<Int32> FeatureLayerColumnMapping
        {
            get
            {
                return m_featureLayerColumnIndex;
            }

            private set
            {
                m_featureLayerColumnIndex = value;
            }
        }

        /// <summary>
        /// Maps the FeatureDataRecord columns to their corresponding underlying FeatureLayer column indexes
        /// </summary>
        public Int32 GeometryColumnIndex
        {
            get
            {
                return m_geometryColumnIndex;
            }

            private set
            {
                m_geometryColumnIndex = value;
            }
        }

        /// <summary>
        /// Maps the FeatureDataRecord columns to their corresponding underlying FeatureLayer column indexes
        /// </summary>
        public Int32 DisplayColumnIndex
        {
            get
            {
                return m_displayColumnIndex;
            }

            private set
            {
                m_displayColumnIndex = value;
            }
        }

        /// <summary>
        /// Maps the FeatureDataRecord columns to their corresponding underlying FeatureLayer column indexes
        /// </summary>
        public Int32 FidColumnIndex
        {
            get
            {
                return m_fidColumnIndex;
            }

            private set
            {
                m_fidColumnIndex = value;
            }
        }

        /// <summary>
        /// Maps the FeatureDataRecord columns to their corresponding underlying FeatureLayer column indexes
        /// </summary>
        public Int32 SubtypeColumnIndex
        {
            get
            {
                return m_subtypeColumnIndex;
            }

            private set
            {
                m_subtypeColumnIndex = value;
            }
        }

        /// <summary>
        /// Maps the FeatureDataRecord columns to their corresponding underlying FeatureLayer column indexes
        /// </summary>
        public Int32 GlobalIdColumnIndex
        {
            get
            {
                return m_globalIdColumnIndex;
            }

            private set
            {
                m_globalIdColumnIndex = value;
            }
        }

        /// <summary>
        /// The underlying FeatureLayer for which this FeatureDataReader provide access
        /// </summary>
        public FeatureLayer FeatureLayer
        {
            get
            {
                return m_featureLayer;
            }
            private set
            {
                m_featureLayer = value;
            }
        }

        /// <summary>
        /// Returns the <see cref="ESRI.ArcGIS.Mobile.Geometries.Geometry"/> value from
        /// the current record.
        /// </summary>
        /// <returns>Geometry at the specified index.</returns>
        public Geometry GetGeometry()
        {
            return CurrentRecord.GetGeometry();
        }

        /// <summary>
        /// Sets the <see cref="ESRI.ArcGIS.Mobile.Geometries.Geometry"/> value from
        /// the current record.
        /// </summary>
        public void SetGeometry(Geometry value)
        {
            CurrentRecord.SetGeometry(value);
        }

        /// <summary>
        /// Gets the subtype code from the current record.
        /// </summary>
        /// <returns>Subtype code.</returns>
        public Int32 GetSubtypeCode()
        {
            return CurrentRecord.GetSubtypeCode();
        }

        /// <summary>
        /// Gets the FID from the current record.
        /// </summary>
        /// <returns>FID of the current record.</returns>
        public Int32 GetFid()
        {
            return CurrentRecord.GetFid();
        }

        /// <summary>
        /// Gets the GlobalId from the current record.
        /// </summary>
        /// <returns>GlobalID of the current record.</returns>
        public GlobalId GetGlobalId()
        {
            return CurrentRecord.GetGlobalId();
        }

        public Int32 RecordsAffected
        {
            // Always -1, the IDataReader value for readers that run no modifying statement.
            get { return -1; }
        }

        /// <summary>
        /// IDataReader.IsClosed Implementation.  Indicates whether the close method was called.
        /// </summary>
        public Boolean IsClosed
        {
            get
            {
                return m_isClosed;
            }
            private set
            {
                m_isClosed = value;
            }
        }

        /// <summary>
        /// IFeatureDataRecord Implementation - whether the underlying FeatureLayer will insert new features.
        /// </summary>
        public Boolean AllowNew
        {
            get
            {
                // Inserts need every layer column. A reader over a subset, such as 2 of 3 columns,
                // reports false even on an editable layer.
                return (this.FeatureLayer.AllowNew && !ReadOnly && (FeatureLayerColumnMapping.Count == this.FeatureLayer.Columns.Count));
            }
        }

        /// <summary>
        /// IFeatureDataRecord Implementation - whether the underlying FeatureLayer will modify its existing features.
        /// </summary>
        public Boolean AllowModify
        {
            get
            {
                // Unlike AllowNew, a column subset does not prevent modifying existing features.
                return (this.FeatureLayer.AllowModify && !ReadOnly);
            }
        }

        /// <summary>
        /// <see cref="IFeatureDataRecord.StoredEditState"/>
        /// </summary>
        public EditState StoredEditState
        {
            get
            {
                return CurrentRecord.StoredEditState;
            }
        }


        /// <summary>
        /// Obsolete. Use StoredEditSate.
        /// </summary>
        [Obsolete("Use StoredEditSate.")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public EditState CachedEditSate
        {
            get
            {
                return StoredEditState;
            }
        }
        
        /// <summary>
        /// Not supported.
        /// </summary>
        public Boolean NextResult()
        {
            return false;
        }

        /// <summary>
        /// Not supported
        /// </summary>
        public Int32 Depth
        {
            get { return 0; }
        }

        #region IDataRecord Overrides

        /// <summary>
        /// IDataRecord.GetSchemaTable() Implementation
        /// </summary>
        /// <returns></returns>
        public DataTable GetSchemaTable()
        {
            DataTable table = new DataTable();
            table.Locale = System.Globalization.CultureInfo.InvariantCulture;
            table.Columns.Add(System.Data.Common.SchemaTableColumn.ColumnName, typeof(String));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.ColumnOrdinal, typeof(Int32));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.ColumnSize, typeof(Int32));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.NumericPrecision, typeof(Int16));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.NumericScale, typeof(Int16));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.DataType, typeof(Type));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.ProviderType, typeof(Int16));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.IsLong, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.AllowDBNull, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableOptionalColumn.IsReadOnly, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableOptionalColumn.IsRowVersion, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.IsUnique, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.IsKey, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableOptionalColumn.IsAutoIncrement, typeof(Boolean));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.BaseSchemaName, typeof(String));
            table.Columns.Add(System.Data.Common.SchemaTableOptionalColumn.BaseCatalogName, typeof(String));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.BaseTableName, typeof(String));
            table.Columns.Add(System.Data.Common.SchemaTableColumn.BaseColumnName, typeof(String));
            table.Columns.Add(System.Data.Common.SchemaTableOptionalColumn.DefaultValue, typeof(object));

            Boolean isReadOnly = false;
            Boolean isKey = false;
            Boolean isUnique = false;
            Boolean isAutoInc = false;

            // One row per reader column, including an FID column appended to a requested subset.
            for (Int32 i = 0, count = FieldCount; i < count; i++)
            {
                DataColumn column = Columns[i];

                // Report the FID and GlobalId columns as read-only unique keys
                if (i == FidColumnIndex || i == GlobalIdColumnIndex)
                {
                    isReadOnly = true;
                    isKey = true;
                    isUnique = true;
                    isAutoInc = false;
                }
                else
                {
                    isReadOnly = column.ReadOnly;
                    isKey = false;
                    isUnique = column.Unique;
                    isAutoInc = column.AutoIncrement;
                }

                DataRow row = table.NewRow();

                row[System.Data.Common.SchemaTableColumn.ColumnName] = column.ColumnName;
                // Ordinals are reported 0-based, matching GetOrdinal and the indexers.
                row[System.Data.Common.SchemaTableColumn.ColumnOrdinal] = i;
                row[System.Data.Common.SchemaTableColumn.ColumnSize] = column.MaxLength;
                // No precision, scale or provider type is known, so 0, 0 and -1 are reported.
                row[System.Data.Common.SchemaTableColumn.NumericPrecision] = 0;
                row[System.Data.Common.SchemaTableColumn.NumericScale] = 0;
                row[System.Data.Common.SchemaTableColumn.DataType] = column.DataType;
                row[System.Data.Common.SchemaTableColumn.ProviderType] = -1;
                row[System.Data.Common.SchemaTableColumn.IsLong] = false;
                row[System.Data.Common.SchemaTableColumn.AllowDBNull] = column.AllowDBNull;
                row[System.Data.Common.SchemaTableOptionalColumn.IsReadOnly] = isReadOnly;
                row[System.Data.Common.SchemaTableOptionalColumn.IsRowVersion] = false;
                row[System.Data.Common.SchemaTableColumn.IsUnique] = isUnique;
                row[System.Data.Common.SchemaTableColumn.IsKey] = isKey;
                row[System.Data.Common.SchemaTableOptionalColumn.IsAutoIncrement] = isAutoInc;
                row[System.Data.Common.SchemaTableOptionalColumn.DefaultValue] = column.DefaultValue;

                table.Rows.Add(row);
            }

            return table;
        }

        #endregion

        #region IDispose Overrides

        /// <summary>
        /// Calls Dispose(true) and GC.SupressFinalize.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// May run more than once. Removing the handler does nothing when it is not attached, and
        /// commit and release happen only on the first close.
        /// </summary>
        private void Dispose(bool disposing)
        {
            FeatureLayer.MobileCache.Closing -= new EventHandler(MobileCache_Closing);

            if (!IsClosed)
            {
                IsClosed = true;

                // Only an explicit Close or Dispose commits; the finalizer drops queued writer
                // edits.
                if (disposing)
                {
                    // Only commit edits if the Dispose was requested
                    CommitEdits();
                }

                // Handles are released on both paths.
                ReleaseHandle();
            }
            if (this.CurrentRecord != null)
            {
                // CurrentRecord is disposed only on the explicit path; the finalizer leaves it
                // alone.
                if (disposing)
                {
                    this.CurrentRecord.Dispose();
                    this.CurrentRecord = null;
                }
            }
        }

        #endregion

        private void ReleaseHandle()
        {
            // Each handle is zeroed after release, so a second call does nothing and InitCursor
            // will open a new reader.
            if (this.ReaderNativeHandle != IntPtr.Zero)
            {
                NativeMethods.FeatureReader_Release(this.ReaderNativeHandle);
                this.ReaderNativeHandle = IntPtr.Zero;
            }

            if (WriterNativeHandle != IntPtr.Zero)
            {
                NativeMethods.FeatureWriter_Release(WriterNativeHandle);
                WriterNativeHandle = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Commit the data changes that have been made against the reader.
        /// </summary>
        private void CommitEdits()
        {
            // Only SQLite storage queues edits on a writer. A zero writer means no Delete, Insert
            // or Update has gone through it since it was last released.
            if (MobileCache.SqliteStorage && WriterNativeHandle != IntPtr.Zero)
            {
                FeatureDataReaderTransaction tran = new FeatureDataReaderTransaction(this);
                tran.Execute();
            }
        }

        #region IDataRecord Overrides
        
        /// <summary>
        /// IDataRecord.this[string] Implementation
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public Object this[String name]
        {
            get
            {
                return CurrentRecord[name];
            }
        }

        /// <summary>
        /// IDataRecord.this[Int32] Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Object this[Int32 i]
        {
            get
            {
                return CurrentRecord[i];
            }
        }

        /// <summary>
        ///  IDataRecord.GetValue(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Object GetValue(Int32 i)
        {
            // A closed reader returns null, so the typed getters that unbox the value throw
            // NullReferenceException.
            if (IsClosed)
            {
                return null;
            }

            return CurrentRecord.GetValue(i);
        }

        public void SetValue(Int32 i, Object value)
        {
            // Writes to a closed reader are silently dropped, before the permission check runs.
            if (IsClosed)
            {
                return;
            }

            if (!AllowModify)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
            }

            CurrentRecord.SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetValues(Object[]) Implementation
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public Int32 GetValues(Object[] values)
        {
            // Returns 0 and leaves the array untouched when closed.
            if (IsClosed)
            {
                return 0;
            }

            // Cleared first, so any slot the record does not fill holds null.
            Array.Clear(values, 0, values.Length);
            return CurrentRecord.GetValues(values);
        }


        /// <summary>
        /// Sets the values of the current record.
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public Int32 SetValues(Object[] values)
        {
            if (IsClosed)
            {
                return 0;
            }

            if (!AllowModify)
            {
                throw new InvalidOperationException(Resources.InvalidOperationException_FeatureLayerNonEditable);
            }

            return CurrentRecord.SetValues(values);
        }

        /// <summary>
        /// IDataRecord.IsDBNull(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public bool IsDBNull(Int32 i)
        {
            return CurrentRecord.IsDBNull(i);
        }

        /// <summary>
        /// IDataRecord.GetName(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public String GetName(Int32 i)
        {
            return CurrentRecord.GetName(i);
        }

        /// <summary>
        /// IDataRecord.FieldCount Implementation which returns the total number of columns for the current record.
        /// </summary>
        public Int32 FieldCount
        {
            get
            {
                // Counts mapped columns, including an FID column appended to a requested subset.
                return FeatureLayerColumnMapping.Count;
            }
        }

        /// <summary>
        /// IDataRecord.GetOrdinal(String) Implementation
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public Int32 GetOrdinal(String name)
        {
            return CurrentRecord.GetOrdinal(name);
        }

        /// <summary>
        /// IDataRecord.GetFieldType(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Type GetFieldType(Int32 i)
        {
            return CurrentRecord.GetFieldType(i);
        }

        /// <summary>
        /// IDataRecord.GetDataTypeName(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public String GetDataTypeName(Int32 i)
        {
            // Uses the CLR type name, for example Int32.
            return GetFieldType(i).Name;
        }

        /// <summary>
        /// IDataRecord.GetInt32(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Int32 GetInt32(Int32 i)
        {
            // Direct unboxing cast, so the stored value must be exactly Int32. The other typed
            // getters follow the same rule.
            return (Int32)GetValue(i);
        }

        public void SetInt32(Int32 i, Int32 value)
        {
            SetValue(i, value);
        }


        /// <summary>
        /// IDataRecord.GetBytes Implementation; not supported.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        Int64 IDataRecord.GetBytes(Int32 i, Int64 fieldOffset, Byte[] buffer, Int32 bufferoffset, Int32 length)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// IDataRecord.GetByte(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public Byte GetByte(Int32 i)
        {
            return (byte)GetValue(i);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void SetByte(Int32 i, Byte value)
        {
           SetValue(i, value);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public Decimal GetDecimal(Int32 i)
        {
            return (Decimal)GetValue(i);
        }
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void SetDecimal(Int32 i, Decimal value)
        {
             SetValue(i, value);
        }
        
        // Helper methods for the Field Types that aren't provided in .NET 2.0 (need .NET 3.5 for BitConverter with these types)
        public Byte[] GetBlob(Int32 i)
        {
            return (Byte[])GetValue(i);
        }

        public Bitmap GetBitmap(Int32 i)
        {
            return (Bitmap)GetValue(i);
        }

        public void SetBlob(Int32 i, Byte[] blob)
        {
            SetValue(i, blob);
        }

        public void SetBitmap(Int32 i, Bitmap bitmap)
        {
            SetValue(i, bitmap);
        }

        /// <summary>
        /// IDataRecord.GetInt64(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public Int64 GetInt64(Int32 i)
        {
            return (Int64)GetValue(i);
        }
        
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void SetInt64(Int32 i, Int64 value)
        {
                SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetDouble(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Double GetDouble(Int32 i)
        {
            return (Double)GetValue(i);
        }

        /// <summary>
        /// Sets a double value into the appropriate record column
        /// </summary>
        /// <param name="i"></param>
        /// <param name="value"></param>
        public void SetDouble(Int32 i, Double value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetBoolean(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public bool GetBoolean(Int32 i)
        {
            return (Boolean)(GetValue(i));
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void SetBoolean(Int32 i, bool value)
        {
                SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetGuid(Int32) Implementation.
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Guid GetGuid(Int32 i)
        {
            return CurrentRecord.GetGuid(i);
        }

        /// <summary>
        /// sets a globalID value into the appropriate field
        /// </summary>
        /// <param name="i"></param>
        /// <param name="value"></param>
        public void SetGuid(Int32 i, Guid value)
        {
             SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetDateTime(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public DateTime GetDateTime(Int32 i)
        {
            return (DateTime)GetValue(i);
        }

        /// <summary>
        /// Sets a datetime value into the appropriate record column
        /// </summary>
        /// <param name="i"></param>
        /// <param name="value"></param>
        public void SetDateTime(Int32 i, DateTime value)
        {
             SetValue(i, value);
        }       

        /// <summary>
        /// IDataRecord.GetFloat(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Single GetFloat(Int32 i)
        {
            return (Single)GetValue(i);
        }

        /// <summary>
        /// Sets a float value into the appropriate record column
        /// </summary>
        /// <param name="i"></param>
        /// <param name="value"></param>
        public void SetFloat(Int32 i, Single value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetData(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public IDataReader GetData(Int32 i)
        {
            // Nested readers are not supported, so this always returns null.
            return null;
        }

        /// <summary>
        /// IDataRecord.GetChars(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        Int64 IDataRecord.GetChars(Int32 i, Int64 fieldoffset, Char[] buffer, Int32 bufferoffset, Int32 length)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// IDataRecord.GetString(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public String GetString(Int32 i)
        {
            return (String)GetValue(i);
        }

        /// <summary>
        /// Sets a string value into the appropriate record column
        /// </summary>
        /// <param name="i"></param>
        /// <param name="value"></param>
        public void SetString(Int32 i, String value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetChar(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public Char GetChar(Int32 i)
        {
            return (Char)GetValue(i);
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public void SetChar(Int32 i, Char value)
        {
                SetValue(i, value);
        }

        /// <summary>
        /// IDataRecord.GetInt16(Int32) Implementation
        /// </summary>
        /// <param name="i"></param>
        /// <returns></returns>
        public Int16 GetInt16(Int32 i)
        {
            return (Int16)GetValue(i);
        }

        public void SetInt16(Int32 i, Int16 value)
        {
            SetValue(i, value);
        }

        #endregion
    }
}
