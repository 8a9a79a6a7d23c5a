using System;
using System.Data;
using System.Text;
using System.Globalization;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Represents a single record in a table.
    /// </summary>
    public sealed class FeatureDataRecord : IFeatureDataRecordEdit, IFeatureDataRecord
    {
        #region private fields

        private bool _updated;
        private Geometry _geometry;
        private object[] _values;

        /// <summary>
        /// The enclosing feature data reader
        /// </summary>
        private FeatureDataReader _reader;

        private FeatureHandle _featureHandle;

        #endregion

        #region internal protected....

        // The constructor is internal to ensure that applications cannot create new instances of the IRecord interface
        internal FeatureDataRecord(FeatureDataReader reader)
        {
            Reader = reader;
            // The record starts with an empty handle. GetValue throws until Initialize supplies a
            // feature, unless a pending FID is present.
            NativeHandle = new FeatureHandle();
        }

        #endregion

        /// <summary>
        /// A destructor to clean up the FeatureDataRecord object
        /// </summary>
        ~FeatureDataRecord()
        {
            // Passing false skips Release, so the finalizer never closes the handle or touches
            // other objects.
            Dispose(false);
        }

        /// <summary>
        /// Gets the feature data reader associated with the record
        /// </summary>
        internal FeatureDataReader Reader
        {
            get { return _reader; }
            private set { _reader = value; }
        }

        /// <summary>
        /// Gets the columns in the reader associated with the record, in column order
        /// </summary>
        private IList<DataColumn> Columns
        {
            get { return this.Reader.Columns; }
        }

        /// <summary>
        /// Gets the column index mappings from the columns in the feature data reader in to the 
        /// columns of the feature layer on disk
        /// </summary>
        internal IList<int> ColumnMapping
        {
            get { return this.Reader.FeatureLayerColumnMapping; }
        }

        /// <summary>
        /// Gets the column index in a feature data reader where the 
        /// geometry value of a feature can be retrieved.
        /// </summary>
        /// <remarks>
        /// The column index is returned based on the query passed to the
        /// FeatureLayer's ExecuteReader method.
        /// </remarks>
        public int GeometryColumnIndex
        {
            get { return this.Reader.GeometryColumnIndex; }
        }

        /// <summary>
        /// Gets the column index in a feature data reader where the display 
        /// value of a feature can be retrieved.
        /// </summary>
        /// <remarks>
        /// The column index is returned based on the query passed to the
        /// FeatureLayer's ExecuteReader method.
        /// </remarks>
        public int DisplayColumnIndex
        {
            get { return this.Reader.DisplayColumnIndex; }
        }

        /// <summary>
        /// Gets the column index in a feature data reader where the FID 
        /// value of a feature can be retrieved.
        /// </summary>
        /// <remarks>
        /// The column index is returned based on the query passed to the
        /// FeatureLayer's ExecuteReader method.
        /// </remarks>
        public int FidColumnIndex
        {
            get { return this.Reader.FidColumnIndex; }
        }

        /// <summary>
        /// Gets the column index in a feature data reader where the 
        /// subtype value of a feature can be retrieved.
        /// </summary>
        /// <remarks>
        /// The column index is returned based on the query passed to the
        /// FeatureLayer's ExecuteReader method.
        /// </remarks>
        public int SubtypeColumnIndex
        {
            get { return this.Reader.SubtypeColumnIndex; }
        }

        /// <summary>
        /// Gets the column index in a feature data reader where the 
        /// Global ID value of a feature can be retrieved.
        /// </summary>
        /// <remarks>
        /// The column index is returned based on the query passed to the
        /// FeatureLayer's ExecuteReader method.
        /// </remarks>
        public int GlobalIdColumnIndex
        {
            get { return this.Reader.GlobalIdColumnIndex; }
        }

        /// <summary>
        /// Gets the number of columns in the current row.
        /// </summary>
        /// <remarks>
        /// This number will reflect the number of columns returned based on the query passed to the
        /// FeatureLayer's ExecuteReader method.
        /// </remarks>
        public int FieldCount
        {
            get { return this.Columns.Count; }
        }

        /// <summary>
        /// Gets the edit state for the record
        /// </summary>
        public EditState StoredEditState
        {
            // The lookup uses the FID, so it fails in the same cases as GetFid.
            get { return FeatureLayer.GetStoredEditState(GetFid()); }
        }

        /// <summary>
        /// Gets the value for the column name corresponding to the geometry.
        /// </summary>
        /// <returns>The geometry object including a point,line or area representation of the feature</returns>
        public Geometry GetGeometry()
        {
            // A negative index means the query has no geometry column, so this returns null
            // instead of throwing.
            if (GeometryColumnIndex < 0)
                return null;
            return GetValue(GeometryColumnIndex) as Geometry;
        }

        /// <summary>
        /// Sets the geometry in the geometry column.
        /// </summary>
        /// <param name="value">The geometry to set</param>
        public void SetGeometry(Geometry value)
        {
            // Without a geometry column the call does nothing and reports nothing.
            if (GeometryColumnIndex < 0)
                return;

            SetValue(GeometryColumnIndex, value);
        }

        /// <summary>
        /// Gets the FID associated with the row.
        /// </summary>
        /// <returns>The FID associated with the row.</returns>
        public int GetFid()
        {
            return (int)GetValue(FidColumnIndex);
        }

        /// <summary>
        /// Gets the Global ID associated with the row.
        /// </summary>
        /// <returns>The Global ID associated with the row.</returns>
        public GlobalId GetGlobalId()
        {
            return (GlobalId)GetValue(GlobalIdColumnIndex);
        }

        /// <summary>
        /// Gets the subtype code for a row
        /// </summary>
        /// <returns>A value indicating the subtype of the values in the row, or 0 if the feature layer does not use subtypes</returns>
        public int GetSubtypeCode()
        {
            // Layers without a subtype column report 0. A DBNull code throws rather than being
            // reported as 0.
            if (SubtypeColumnIndex < 0)
                return 0;

            object value = GetValue(SubtypeColumnIndex);
            if (value == DBNull.Value)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_InvalidNullValue);

            // Convert accepts any numeric storage type, where a direct cast would require a boxed
            // Int32.
            return Convert.ToInt32(value);
        }

        /// <summary>
        /// Returns a byte array representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Array of bytes representing the data at the column specified by
        /// the column index, or null if the data referred is of type DBNULL</returns>
        public byte[] GetBlob(int i)
        {
            object value = GetValue(i);
            // Both null and DBNull yield null; any other value that is not a byte array throws
            // InvalidCastException.
            if (value == null || value == DBNull.Value)
                return null;
            return (byte[])value;
        }

        /// <summary>
        /// Sets the value of a column to a byte array.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="blob">The value of the column to set</param>
        public void SetBlob(int i, byte[] blob)
        {
            SetValue(i, blob);
        }

        /// <summary>
        /// Returns a Boolean representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Boolean representing the data at the column specified by the column index</returns>
        public bool GetBoolean(int i)
        {
            // The typed getters unbox directly, so the stored type must match exactly. An Int16
            // column read with GetInt32 throws InvalidCastException, and so does a DBNull value.
            return (bool)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Boolean.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetBoolean(int i, bool value)
        {
            // The typed setters all go through SetValue, so every check applies. The value is
            // converted to the column type, so SetInt32 on a Double column stores a double.
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Byte representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Byte representing the data at the column specified by the column index</returns>
        public byte GetByte(int i)
        {
            return (byte)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Byte.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetByte(int i, byte value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Not Supported.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="fieldOffset"></param>
        /// <param name="buffer"></param>
        /// <param name="bufferoffset"></param>
        /// <param name="length"></param>
        /// <returns>throws an exception when this method is called.</returns>
        long IDataRecord.GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Returns a Character representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Character representing the data at the column specified by the column index</returns>
        public char GetChar(int i)
        {
            return (char)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Char.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetChar(int i, char value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Not supported.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="fieldoffset"></param>
        /// <param name="buffer"></param>
        /// <param name="bufferoffset"></param>
        /// <param name="length"></param>
        /// <returns>throws an exception when this method is called.</returns>
        long IDataRecord.GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Not Supported.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>null when this method is called</returns>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public IDataReader GetData(int i)
        {
            // This returns null, unlike GetBytes and GetChars, which throw.
            return null;
        }

        /// <summary>
        /// Gets the name of the data type of the column.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>The data type name of specified column index within this row.</returns>
        public string GetDataTypeName(int i)
        {
            return GetFieldType(i).Name;
        }

        /// <summary>
        /// Returns a DateTime object representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>DateTime object representing the data at the column specified by the column index</returns>
        public DateTime GetDateTime(int i)
        {
            return (DateTime)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a DateTime.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetDateTime(int i, DateTime value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Decimal object representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Decimal object representing the data at the column specified by the column index</returns>
        public decimal GetDecimal(int i)
        {
            return (decimal)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Decimal.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetDecimal(int i, decimal value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Double representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Double representing the data at the column specified by the column index</returns>
        public double GetDouble(int i)
        {
            return (double)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Double.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetDouble(int i, double value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns the Type object representing the type of the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Type object representing the type of the data at the column specified by the column index</returns>
        public Type GetFieldType(int i)
        {
            return this.Columns[i].DataType;
        }

        /// <summary>
        /// Returns a Single representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Single representing the data at the column specified by the column index </returns>
        public float GetFloat(int i)
        {
            return (float)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Single.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetFloat(int i, float value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Guid representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Guid representing the data at the column specified by the column index </returns>
        public Guid GetGuid(int i)
        {
            return (Guid)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Guid.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetGuid(int i, Guid value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Short representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Short representing the data at the column specified by the column index </returns>
        public short GetInt16(int i)
        {
            return (short)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Short.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetInt16(int i, short value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Integer representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Integer representing the data at the column specified by the column index </returns>
        public int GetInt32(int i)
        {
            return (int)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to an Integer.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetInt32(int i, int value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Returns a Long Integer representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Long Integer representing the data at the column specified by the column index </returns>
        public long GetInt64(int i)
        {
            return (long)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a Long Integer.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetInt64(int i, long value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Sets the value of a column to a NULL data value.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        public void SetNull(int i)
        {
            SetValue(i, DBNull.Value);
        }

        /// <summary>
        /// Gets the name of the column, given the index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>The name of the column at the index</returns>
        public string GetName(int i)
        {
            return this.Columns[i].ColumnName;
        }

        /// <summary>
        /// Returns the index of the specified field name.
        /// </summary>
        /// <param name="name">A field name</param>
        /// <returns>The index of the named field</returns>
        /// <remarks>
        /// This method returns -1 if the field name is not found.  Field names are not
        /// case-sensitive.
        /// </remarks>
        public int GetOrdinal(string name)
        {
            // This is a linear scan where the first match wins. The comparison ignores case under
            // the invariant culture, so "NAME" matches "name".
            for (int i = 0; i < FieldCount; i++)
                if (string.Compare(this.Columns[i].ColumnName, name, true, CultureInfo.InvariantCulture) == 0)
                    return i;

            return -1;
        }

        /// <summary>
        /// Returns a String representing the data at the column specified by
        /// the column index.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>String representing the data at the column specified by the column index </returns>
        public string GetString(int i)
        {
            return (string)GetValue(i);
        }

        /// <summary>
        /// Sets the value of a column to a String.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <param name="value">The value of the column to set</param>
        public void SetString(int i, string value)
        {
            SetValue(i, value);
        }

        /// <summary>
        /// Return all attribute columns in the current row.
        /// </summary>
        /// <param name="values">Array of object values</param>
        /// <returns>Remaining attribute values</returns>
        /// <remarks>
        /// This method returns as many of the columns as will fit in to the input array.
        /// </remarks>
        public int GetValues(object[] values)
        {
            // Copies the smaller of the two counts; for example, 5 fields into a 3-slot array
            // fills 3 slots and returns 3.
            for (int i = 0; i < FieldCount && i < values.Length; i++)
                values[i] = GetValue(i);

            return Math.Min(FieldCount, values.Length);
        }

        /// <summary>
        /// Sets the value of the columns to the attribute values in the array.
        /// </summary>
        /// <param name="values">Array of object values</param>
        /// <returns>Number of attribute values set</returns>
        public int SetValues(object[] values)
        {
            if (values == null)
                throw new ArgumentNullException("values");

            // The subtype is applied first because SetSubtypeCode resets the other editable
            // columns to that subtype's defaults. The loop below then overwrites them with the
            // supplied values. In the reverse order, the supplied values would be replaced by
            // defaults.
            if (SubtypeColumnIndex >= 0)
                SetValue(SubtypeColumnIndex, values[SubtypeColumnIndex]);

            int count = values.Length;
            for (int i = 0; i < count; i++)
                if (i != FidColumnIndex && i != GlobalIdColumnIndex && i != SubtypeColumnIndex)
                    SetValue(i, values[i]);

            // The result is the array length, which includes the skipped columns.
            return count;
        }

        /// <summary>
        /// Returns whether the specified column index returns NULL data.
        /// </summary>
        /// <param name="i">Column index relative to the current query used to retrieve the row</param>
        /// <returns>Boolean value indicating whether the value is DBNull or not</returns>
        public bool IsDBNull(int i)
        {
            // An out-of-range index returns false here instead of throwing as GetValue does.
            if (i < 0 || i >= FieldCount)
                return false;

            return GetValue(i) == DBNull.Value;
        }

        /// <summary>
        /// Return an attribute column in the current row by its name.
        /// </summary>
        /// <param name="name">Column name relative to the current query used to retrieve the row</param>
        public object this[string name]
        {
            // An unknown name gives -1, which GetValue rejects with ArgumentOutOfRangeException.
            get { return GetValue(GetOrdinal(name)); }
        }

        /// <summary>
        /// Return an attribute column in the current row by its zero-based index.
        /// </summary>
        public object this[int i]
        {
            get { return GetValue(i); }
        }

        internal void Dispose()
        {
            // Calls to this method indicate programmatic disposal of the object
            Dispose(true);
            // No reason to perform finalize
            GC.SuppressFinalize(this);
        }

        internal void Dispose(bool disposing)
        {
            // Only explicit disposal releases the native handle.
            if (disposing)
            {
                // Dispose of Managed Objects
                Release();
            }
        }

        #region internal methods

        /// <summary>
        /// Indicates whether the record has been updated; used by the
        /// FeatureDataReader class only.
        /// </summary>
        public bool Updated
        {
            get { return this._updated; }
            internal set
            {
                this._updated = value;
                // Clearing Updated discards every pending value, so later reads come from the
                // native feature again.
                if (!value)
                    _values = null;
            }
        }

        /// <summary>
        /// Gets a handle to a native feature retrieved from the query,
        /// which should not be used outside of the reader.
        /// </summary>
        internal FeatureHandle NativeHandle
        {
            get { return _featureHandle; }
            private set { _featureHandle = value; }
        }

        /// <summary>
        /// Retrieves the feature layer
        /// </summary>
        public FeatureLayer FeatureLayer
        {
            get { return Reader.FeatureLayer; }
        }

        internal void Initialize(FeatureHandle featureHandle)
        {
            // Release runs first, closing the previous handle and dropping the cached geometry and
            // pending edits, so nothing from the previous row carries into this one.
            Release();
            NativeHandle = featureHandle;
        }

        internal void Initialize(FeatureHandle featureHandle, Geometry geometry)
        {
            Initialize(featureHandle);
            // This is assigned after Initialize because Release clears _geometry. Caching it means
            // GetValue never extracts geometry from the handle.
            this._geometry = geometry;
        }

        internal void Release()
        {
            // Close is also called on the empty handle a new record starts with.
            NativeHandle.Close();
            _geometry = null;
            Updated = false;
        }

        public object GetValue(int index)
        {
            if (index < 0 || index >= FieldCount)
                throw new ArgumentOutOfRangeException("index");

            // ok, object has been updated and value requested
            if (_values != null && _values[index] != null)
            {
                return _values[index];
            }

            // An invalid handle with a pending FID marks a record with no native feature behind
            // it. Its unedited columns read as DBNull instead of throwing.
            if (NativeHandle.IsInvalid && _values != null && _values[FidColumnIndex] != null)
            {
                return DBNull.Value;
            }
            else if (NativeHandle.IsInvalid)
            {
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_RecordNotInitialized);
            }


            if (index == FidColumnIndex)
            {
                // The FID comes from the feature ID itself, not from a mapped column.
                return NativeMethods.Feature_GetID(NativeHandle);
            }
            else if (index == GeometryColumnIndex)
            {
                // Geometry is extracted at most once per feature and stays cached until Release.
                if (_geometry == null)
                {
                    _geometry = FeatureLayer.ExtractGeometry(NativeHandle);
                }
                return _geometry;
            }

            // ColumnMapping translates the reader's column index into the layer's column index on
            // disk.
            return NativeMethods.Feature_GetValue(NativeHandle, ColumnMapping[index]);
        }

        internal void SetFid(int fid)
        {
            // SetFid and SetGlobalId write Values directly because SetValue ignores these columns.
            // Neither one sets Updated.
            Values[FidColumnIndex] = fid;
        }

        internal void SetGlobalId(GlobalId globalId)
        {
            if (GlobalIdColumnIndex < 0)
                return;

            Values[GlobalIdColumnIndex] = globalId;
        }

        /// <summary>
        /// Sets the subtype code for a row
        /// </summary>
        /// <param name="subtypeCode">The new subtype code</param>
        internal void SetSubtypeCode(int subtypeCode)
        {
            // The code is validated before any default is written, so a rejected code leaves the
            // record unchanged.
            object value = subtypeCode;
            string message = FeatureLayer.ValidateSubtype(value);

            if (!String.IsNullOrEmpty(message))
                throw new InvalidOperationException(message);

            for (int i = 0; i < Columns.Count; i++)
            {
                // Every other editable column is reset to the subtype default, which overwrites
                // pending edits. Updated is set only if at least one column received a default.
                if (Columns[i].ReadOnly || i == SubtypeColumnIndex || i == FidColumnIndex || i == GeometryColumnIndex || i == GlobalIdColumnIndex)
                    continue;

                FeatureLayer.SetDefaultValue(Values, i, Columns[i], subtypeCode);
                Updated = true;
            }

            // A layer without a subtype column still gets the defaults applied above.
            if (SubtypeColumnIndex < 0)
                return;

            Values[SubtypeColumnIndex] = subtypeCode;
        }

        /// <summary>
        /// Sets the value in the row
        /// </summary>
        /// <param name="index">The column index to set the value for</param>
        /// <param name="value">The value to set</param>
        public void SetValue(int index, object value)
        {
            if (index < 0 || index >= FieldCount)
                throw new ArgumentOutOfRangeException("index");

            // These columns are silently ignored here; SetFid and SetGlobalId write them directly.
            if (index == FidColumnIndex || index == GlobalIdColumnIndex)
                return;

            // The editability checks run before the read-only check, so on a non-editable layer
            // even a read-only column throws instead of being ignored.
            if (!FeatureLayer.AllowModify)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_FeatureLayerNonEditable);

            // Editing geometry needs AllowNew as well as AllowModify.
            if (index == GeometryColumnIndex && !FeatureLayer.AllowNew)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_GeometryNotEditable);

            if (Columns[index].ReadOnly)
                return;

            // Null is turned into DBNull so that a null slot in Values keeps meaning "no pending
            // edit".
            if (value == null)
                value = DBNull.Value;

            if (index == SubtypeColumnIndex)
            {
                // Routing through SetSubtypeCode resets the other editable columns. DBNull cannot
                // be converted to Int32, so nulling the subtype throws.
                SetSubtypeCode(Convert.ToInt32(value));
                return;
            }
            else if (index == GeometryColumnIndex)
            {
                // Geometry is validated only by the layer; it skips type conversion and the
                // uniqueness check.
                string message = FeatureLayer.ValidateGeometry(value);
                if (!String.IsNullOrEmpty(message))
                    throw new ArgumentException(message, "value");

                Values[index] = value;
                Updated = true;
                return;
            }

            if (value == DBNull.Value && !Columns[index].AllowDBNull)
                throw new ArgumentException(Properties.Resources.InvalidOperationException_InvalidNullValue, "value");
            else if (value != DBNull.Value)
            {
                try
                {
                    // Conversion uses the current culture, so string input is parsed according to
                    // the user's locale. Any conversion failure becomes an ArgumentException.
                    value = Convert.ChangeType(value, GetFieldType(index), CultureInfo.CurrentCulture);
                }
                catch
                {
                    throw new ArgumentException(Properties.Resources.InvalidOperationException_InvalidValueType, "value");
                }
            }

            // Before storing, the layer is queried for any row that already holds this value, and
            // any match rejects it.
            if (Columns[index].Unique && value != DBNull.Value)
            {
                NativeFieldType inType = NativeMethods.ToNativeType(Columns[index].DataType);
                StringBuilder query = new StringBuilder(Columns[index].ColumnName, 100);

                switch (inType)
                {
                    case NativeFieldType.Int16:
                    case NativeFieldType.Int32:
                    case NativeFieldType.Single:
                    case NativeFieldType.Double:
                        query.Append(" = ");
                        query.Append(Convert.ToString(value, CultureInfo.InvariantCulture));
                        break;
                    case NativeFieldType.String:
                    case NativeFieldType.Guid:
                    case NativeFieldType.GlobalID:
                        query.Append(" = '");
                        // Single quotes are doubled so the value cannot end the literal early; for
                        // example, O'Hara becomes 'O''Hara'.
                        query.Append(value.ToString().Replace("'", "''"));
                        query.Append("'");
                        break;
                    case NativeFieldType.Date:
                        query.Append(" = DATE'");
                        query.Append(((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                        query.Append("'");
                        break;
                    // Unique columns of any type not listed here cannot be set at all, because
                    // this throws.
                    default:
                        // not supported
                        throw new InvalidOperationException();
                }


                // Only the tested column is fetched, and finding a single row is enough to reject
                // the value, unless it equals the value stored for the record being edited.
                using (FeatureDataReader reader = FeatureLayer.GetDataReader(new QueryFilter(query.ToString(), true), new string[] { Columns[index].ColumnName }))
                {
                    if (reader.Read() && (NativeHandle.IsInvalid
                        || !value.Equals(NativeMethods.Feature_GetValue(NativeHandle, ColumnMapping[index]))))
                        throw new ArgumentException(Properties.Resources.ArgumentException_FeatureRecordValueNonUnique, "value");
                }
            }

            Values[index] = value;
            Updated = true;
        }

        /// <summary>
        /// Gets the values from which the GetValue method will return values. 
        /// It initializes the array if it has not yet been used.
        /// </summary>
        internal object[] Values
        {
            // Returns an array of values initialized to nulls.
            get
            {
                if (_values == null)
                {
                    // Every slot starts as null, meaning no pending edit for that column.
                    _values = new object[ColumnMapping.Count];
                    Array.Clear(_values, 0, ColumnMapping.Count);
                }
                return _values;
            }
        }

        internal uint GetChecksum()
        {
            // The checksum comes from the native feature, so pending edits in Values do not affect
            // it.
            return NativeMethods.Feature_GetChecksum(NativeHandle);
        }

        #endregion
    }
}
