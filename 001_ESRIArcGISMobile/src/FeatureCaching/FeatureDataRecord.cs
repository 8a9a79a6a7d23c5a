#nullable disable
using System;
using System.Collections.Generic;
using System.Data;
using System.ComponentModel;
using System.Globalization;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Properties;
using System.Text;
using System.Collections;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
   /// <summary>
   /// Provides an interface to read or edit the values of the current record from <see cref="FeatureDataReader"/>.
   /// </summary>
   public sealed class FeatureDataRecord : IFeatureDataRecordEdit, IDisposable
   {
      private bool _updated = false;
      private object[] _values;
      private Geometry _geometry;

      /// <summary>
      /// Constructs an instance of <see cref="FeatureDataRecord"/> based on a FeatureDataReader
      /// </summary>
      internal FeatureDataRecord(FeatureDataReader reader)
      {
         Reader = reader;
         NativeHandle = new FeatureHandle();
      }

      /// <summary>
      /// Destructor which will take care of releasing the the current record.
      /// </summary>
      ~FeatureDataRecord()
      {
         Release();
      }

      internal FeatureDataReader Reader { get; private set; }

      private IList<SourceDataColumn> Columns
      {
         get { return Reader.Columns; }
      }
      internal IList<int> ColumnMapping
      {
         get { return Reader.FeatureSourceColumnMapping; }
      }

      /// <summary> 
      /// The index of the geometry column. If geometry column not found, -1 will be returned.
      /// </summary>
      public int GeometryColumnIndex
      {
         get { return Reader.GeometryColumnIndex; }
      }

      /// <summary> 
      /// The index of the display column. If display column not found, -1 will be returned.
      /// </summary>
      public int DisplayColumnIndex
      {
         get { return Reader.DisplayColumnIndex; }
      }

      /// <summary> 
      /// The index of the primary key column.
      /// </summary>
      public int FidColumnIndex
      {
         get { return Reader.FidColumnIndex; }
      }

      /// <summary> 
      /// The index of the subtype column. If subtype column not found, -1 will be returned.
      /// </summary>
      public int SubtypeColumnIndex
      {
         get { return Reader.SubtypeColumnIndex; }
      }

      /// <summary> 
      /// The index of the GlobalID column. If GlobalID column not found, -1 will be returned.
      /// </summary>
      public int GlobalIdColumnIndex
      {
         get { return Reader.GlobalIdColumnIndex; }
      }

      /// <summary>
      /// Gets the number of columns in the current record.
      /// </summary>
      public int FieldCount
      {
         get { return Columns.Count; }
      }

      /// <summary>
      /// Gets the edit state of the current feature. For example, a new feature in the feature source stored in the file
      /// geodatabase will have edit state as EditState.Added.
      /// </summary>
      public EditState StoredEditState
      {
         get { return FeatureSource.GetStoredEditState(GetFid()); }
      }

      /// <summary>
      /// Gets the geometry value of the current feature
      /// </summary>
      /// <returns>The geometry value of the current feature.</returns>
      /// <remarks>
      /// If the FeatureSource has no geometry column, null will always be returned.
      /// </remarks>
      public Geometry GetGeometry()
      {
         if (GeometryColumnIndex < 0)
            return null;
         return GetValue(GeometryColumnIndex) as Geometry;
      }

      /// <summary>
      /// Sets geometry for the current feature.
      /// </summary>
      /// <param name="value">A valid geometry value.</param>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// <li>The FeatureSource is not a new feature record</li>
      /// </ul>
      /// </exception>
      /// <exception cref="System.ArgumentException">The value of a feature not compatible with Geometry</exception>
      /// <exception cref="System.ArgumentException">Geometry value can not be empty</exception>
      /// <exception cref="System.ArgumentException">Invalid geometry dimension</exception>
      /// <remarks>Does nothing if the FeatureSource has no geometry column</remarks>
      public void SetGeometry(Geometry value)
      {
         if (GeometryColumnIndex < 0)
            return;
         SetValue(GeometryColumnIndex, value);
      }

      /// <summary>
      /// Gets the primary key value of the current record
      /// </summary>
      public int GetFid()
      {
         return (int)GetValue(FidColumnIndex);
      }

      /// <summary>
      /// Gets the GlobalID value of the current record. If the source table does not support GlobalIDs, GlobalId.Empty will be returned.
      /// </summary>
      /// <returns>The GlobalID value of the current record.</returns>
      public GlobalId GetGlobalId()
      {
         // A missing GlobalID column gives index -1, which returns the empty GlobalId before
         // GetValue is reached.
         if (GlobalIdColumnIndex < 0)
            return GlobalId.Empty;
         return (GlobalId)GetValue(GlobalIdColumnIndex);
      }

      /// <summary>
      /// Gets subtype code from a feature.
      /// </summary>
      /// <returns>The subtype code for the features.</returns>
      public int GetSubtypeCode()
      {
         // Without a subtype column the code is 0. A stored DBNull is an error rather than a
         // default.
         if (SubtypeColumnIndex < 0)
            return 0;

         object value = GetValue(SubtypeColumnIndex);
         if (value == DBNull.Value)
            throw new InvalidOperationException(Resources.InvalidOperationException_InvalidNullValue);

         return Convert.ToInt32(value);
      }      

      #region IDataReader Members

      /// <summary>
      /// Returns the value of the specified column as a byte array.
      /// </summary>
      public byte[] GetBlob(int i)
      {
         object value = GetValue(i);
         // GetValue returns DBNull rather than null for an empty value, so a DBNull cell is also
         // returned as null.
         if (value == null || value == DBNull.Value)
            return null;
         return (byte[])value;
      }
      /// <summary>
      /// Set the value of the specified column in the form of a byte array.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="blob">The new column value.</param>
      /// <remarks>
      ///     <para><b>Rule(s)</b>:</para>
      ///     <list type="bullet">
      ///         <item>
      ///             <description>The blob values cannot exceed 1 MB.</description>
      ///         </item>
      ///     </list>
      /// </remarks>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetBlob(int i, byte[] blob)
      {
         SetValue(i, blob);
      }

      /// <summary>
      /// Returns the value of the specified column as a boolean.
      /// </summary>
      public bool GetBoolean(int i)
      {
         return (bool)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a boolean.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetBoolean(int i, bool value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as a byte.
      /// </summary>
      public byte GetByte(int i)
      {
         return (byte)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a byte.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetByte(int i, byte value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Not supported.
      /// </summary>
      /// <exception cref="NotSupportedException">Thrown </exception>
      long IDataRecord.GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
      {
         throw new NotSupportedException();
      }

      /// <summary>
      /// Returns the value of the specified column as a char.
      /// </summary>
      public char GetChar(int i)
      {
         return (char)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a char.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetChar(int i, char value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Not supported.
      /// </summary>
      long IDataRecord.GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
      {
         throw new NotSupportedException();
      }

      /// <summary>
      /// Not supported
      /// </summary>
      /// <param name="i">The index of the column</param>
      /// <returns></returns>
      [EditorBrowsable(EditorBrowsableState.Never)]
      public IDataReader GetData(int i)
      {
         return null;
      }

      /// <summary>
      /// Returns the name of the source data type.
      /// </summary>
      /// <param name="i">The index of the column</param>
      /// <returns></returns>
      public string GetDataTypeName(int i)
      {
         return GetFieldType(i).Name;
      }

      /// <summary>
      /// Returns the value of the specified column as a DateTime.
      /// </summary>
      public DateTime GetDateTime(int i)
      {
         return (DateTime)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a DateTime.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetDateTime(int i, DateTime value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as a decimal.
      /// </summary>
      public decimal GetDecimal(int i)
      {
         return (decimal)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a decimal.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetDecimal(int i, decimal value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as a double.
      /// </summary>
      public double GetDouble(int i)
      {
         return (double)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a double.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetDouble(int i, double value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Gets the data type of the specified column
      /// </summary>  
      public Type GetFieldType(int i)
      {
         return Columns[i].DataType;
      }

      /// <summary>
      /// Returns the value of the specified column as a float.
      /// </summary>
      public float GetFloat(int i)
      {
         return (float)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a float.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetFloat(int i, float value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as a Guid.
      /// </summary>
      public Guid GetGuid(int i)
      {
         return (Guid)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a Guid.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetGuid(int i, Guid value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as an Int16.
      /// </summary>
      public short GetInt16(int i)
      {
         return (short)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of an Int16.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetInt16(int i, short value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as an Int32.
      /// </summary>
      public int GetInt32(int i)
      {
         return (int)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of an Int32.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetInt32(int i, int value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Returns the value of the specified column as an Int64.
      /// </summary>
      public long GetInt64(int i)
      {
         return (long)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of an Int64.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetInt64(int i, long value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Set the value of the specified column in the form of a DBNull.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      public void SetNull(int i)
      {
         SetValue(i, DBNull.Value);
      }

      /// <summary>
      /// Gets the name of the column, given the column ordinal.
      /// </summary>
      public string GetName(int i)
      {
         return Columns[i].ColumnName;
      }
      /// <summary>
      /// Gets the column ordinal given the name of the column.
      /// </summary>
      public int GetOrdinal(string name)
      {
         for (int i = 0; i < FieldCount; i++)
         {
            // The name match ignores case and uses the invariant culture. A missing name returns
            // -1, and the string indexer then throws ArgumentOutOfRangeException.
            if (string.Compare(Columns[i].ColumnName, name, true, CultureInfo.InvariantCulture) == 0)
               return i;
         }

         return -1;
      }

      /// <summary>
      /// Returns the value of the specified column as a String.
      /// </summary>
      public string GetString(int i)
      {
         return (string)GetValue(i);
      }
      /// <summary>
      /// Set the value of the specified column in the form of a String.
      /// </summary>
      /// <param name="i">The column ordinal.</param>
      /// <param name="value">The new column value.</param>
      /// <exception cref="ArgumentOutOfRangeException">Thrown if the column ordinal is out of range.</exception>
      /// <exception cref="InvalidOperationException">
      /// Thrown if:
      /// <ul>
      /// <li>The FeatureSource is not editable</li>
      /// </ul>
      /// </exception>		
      public void SetString(int i, string value)
      {
         SetValue(i, value);
      }

      /// <summary>
      /// Populates an array of objects with the column values of the current row.
      /// </summary>
      public int GetValues(object[] values)
      {
         for (int i = 0; i < FieldCount && i < values.Length; i++)
         {
            values[i] = GetValue(i);
         }
         // The number copied is the smaller of the column count and the array length.
         return Math.Min(FieldCount, values.Length);
      }

      /// <summary>
      /// set the column values of the current row.
      /// </summary>
      public int SetValues(object[] values)
      {
         // SubtypeColumnIndex is read from values before any length check, so the array must reach
         // that index.
         if (values == null)
            throw new ArgumentNullException("values");
         
         // The subtype change has to be dealt with first
         // because it resets the default values for unsupplied fields
         if (SubtypeColumnIndex >= 0)
            SetValue(SubtypeColumnIndex, values[SubtypeColumnIndex]);

         // values may be shorter than FieldCount; the remaining columns keep their current values.
         // If it is longer, SetValue throws ArgumentOutOfRangeException on the first extra index.
         // Either way, the supplied length is returned.
         int count = values.Length;
         for (int i = 0; i < count; i++)
         {
            // Columns that SetValue handles specially are skipped here. The subtype was already
            // set above, and FID and GlobalID are read-only.
            if (i == FidColumnIndex || i == GlobalIdColumnIndex || i == SubtypeColumnIndex)
               continue;

            SetValue(i, values[i]);         
         }
         return count;
      }

      /// <summary>
      /// Checks if the column value is undefined.
      /// </summary>
      public bool IsDBNull(int i)
      {
         // An out-of-range ordinal reports false here, where GetValue would throw.
         if (i < 0 || i >= FieldCount)
            return false;
         return GetValue(i) == DBNull.Value;
      }

      /// <summary>
      /// The value of the specified column.
      /// </summary>
      public object this[string name]
      {
         get { return GetValue(GetOrdinal(name)); }
      }

      /// <summary>
      /// The value of the specified column.
      /// </summary>
      public object this[int i]
      {
         get { return GetValue(i); }
      }
      #endregion

      #region IDisposable

      /// <summary>
      /// Releases the record.
      /// </summary>
      [EditorBrowsable(EditorBrowsableState.Never)]
      void IDisposable.Dispose()
      {
         Release();
         // Release already ran here, so the finalizer is suppressed to avoid closing the handle a
         // second time.
         GC.SuppressFinalize(this);
      }

      #endregion

      /// <summary>
      /// Gets or sets a value indicating whether the current record has been updated.
      /// </summary>
      public bool Updated
      {
         get { return _updated; }
         // Clearing the flag also throws away all pending values, including a FID set on a new
         // record.
         internal set
         {
            _updated = value;
            if (!value)
               _values = null;
         }
      }

      internal FeatureHandle NativeHandle { get; private set; }

      /// <summary>
      /// Returns the feature source where this record comes from.
      /// </summary>
      public FeatureSource FeatureSource
      {
         get { return Reader.FeatureSource; }
      }

      internal void Initialize(FeatureHandle featureHandle)
      {
         // The previous native handle is closed and pending edits are dropped before the new
         // handle is adopted, so stale values never carry over to the next feature.
         Release();
         NativeHandle = featureHandle;
      }

      internal void Initialize(FeatureHandle featureHandle, Geometry geometry)
      {
         Initialize(featureHandle);
         _geometry = geometry;
      }

      /// <summary>
      /// Runs from both Dispose and the finalizer, so the handle may already be closed when this
      /// executes.
      /// </summary>
      internal void Release()
      {
         NativeHandle.Close();
         _geometry = null;
         Updated = false;
      }

      /// <summary>
      /// Gets the value of the specified column
      /// </summary>
      public object GetValue(int index)
      {
         // The index is checked against the column count before any lookup, so both the
         // pending-edit array and the native read are only reached with an index that is in range.
         if (index < 0 || index >= FieldCount)
            throw new ArgumentOutOfRangeException("index");

         // Pending edits win over stored values. A slot left null means "not edited", which is why
         // SetValue turns null into DBNull.Value before storing it.
         if (_values != null && _values[index] != null)
            return _values[index];

         // With no native feature loaded, a record that already has a FID in its pending values is
         // a new record. Its unset columns read as DBNull rather than failing.
         if (NativeHandle.IsInvalid)
         {
            if (_values != null && _values[FidColumnIndex] != null)
            {
               return DBNull.Value;
            }
            else
               throw new InvalidOperationException(Resources.InvalidOperationException_RecordNotInitialized);
         }

         if (index == FidColumnIndex)
            return NativeMethods.Feature_GetID(NativeHandle);

         // The geometry is extracted from the native feature once and cached. Release and
         // Initialize clear the cache so it never outlives its handle.
         if (index == GeometryColumnIndex)
         {
            if (_geometry == null)
               _geometry = FeatureSource.ExtractGeometry(NativeHandle);
            return _geometry;
         }

         // Record ordinals are mapped to native field positions through ColumnMapping, because the
         // two orders can differ.
         return NativeMethods.Feature_GetValue(NativeHandle, ColumnMapping[index]);
      }
      internal void SetFid(int fid)
      {
         // We don't call SetValue because FIDs are read-only.
         Values[FidColumnIndex] = fid;
      }
      internal void SetGlobalId(GlobalId globalId)
      {
         // We don't call SetValue because GlobalIDs are read-only.
         if (GlobalIdColumnIndex < 0)
            return;
         Values[GlobalIdColumnIndex] = globalId;
      }

      internal void SetSubtypeCode(int subtypeCode)
      {
         // Check subtype code validity
         object newValue = subtypeCode;
         // An invalid code is rejected before anything is written, so a failed change leaves every
         // field untouched.
         string errorMessage = FeatureSource.SubtypeValidationErrorMessage(newValue);
         if (!String.IsNullOrEmpty(errorMessage))
            throw new InvalidOperationException(errorMessage);

         // first: set default field values for non-subtype, non-readonly fields
         // of the new subtype
         for (int i = 0; i < Columns.Count; i++)
         {
            if (Columns[i].ReadOnly)
               continue;

            // Identity, geometry and subtype columns keep their values across a subtype change;
            // only ordinary editable fields receive the new defaults.
            if (i == SubtypeColumnIndex || i == FidColumnIndex
               || i == GeometryColumnIndex || i == GlobalIdColumnIndex)
               continue;

            FeatureSource.SetDefaultValue(Values, i, Columns[i], subtypeCode);
            Updated = true;
         }

         // second:  set this feature's subtype (does not reset defaults)
         if (SubtypeColumnIndex >= 0)
            Values[SubtypeColumnIndex] = subtypeCode;
      }

      /// <summary>
      /// Sets the value of the specified field
      /// </summary>
      public void SetValue(int index, object value)
      {
         if (index < 0 || index >= FieldCount)
            throw new ArgumentOutOfRangeException("index");
         // FID and GlobalID writes are dropped silently, not rejected. SetFid and SetGlobalId
         // write them straight into Values instead.
         if (index == FidColumnIndex || index == GlobalIdColumnIndex)
            // FIDs and GlobalIDs are read-only.
            return;

         if (!FeatureSource.Schema.AllowModify)
            throw new InvalidOperationException(Resources.InvalidOperationException_FeatureSourceNonEditable);

         // Editing geometry needs AllowNew on the schema as well as AllowModify.
         if (index == GeometryColumnIndex && !FeatureSource.Schema.AllowNew)
            throw new InvalidOperationException(Resources.InvalidOperationException_GeometryNotEditable);

         // Read-only columns are ignored without an error, so a bulk SetValues can pass whole
         // rows.
         if (Columns[index].ReadOnly)
            return;
         
         if (value == null)
            value = DBNull.Value;

         // A subtype change is routed to SetSubtypeCode, which also resets defaults. Because of
         // this it skips the null, type and uniqueness checks below. A DBNull here makes
         // Convert.ToInt32 throw.
         if (index == SubtypeColumnIndex)
         {
            SetSubtypeCode(Convert.ToInt32(value));
            return;
         }

         if (index == GeometryColumnIndex)
         {
            string errorMessage = FeatureSource.GeometryValidationErrorMessage(value);
            if(!String.IsNullOrEmpty(errorMessage))
               throw new ArgumentException(errorMessage, "value");

            Values[index] = value;                                        

            Updated = true;
            return;
         }

         // The null rule is checked before conversion, so DBNull never reaches Convert.ChangeType.
         if (value == DBNull.Value && !Columns[index].AllowDBNull)
            throw new ArgumentException(Resources.InvalidOperationException_InvalidNullValue, "value");

         if (value != DBNull.Value)
         {
            try
            {
               // The value is converted with the current culture, so a string such as "1,5" parses
               // differently depending on the machine locale. Any conversion failure is reported
               // as an ArgumentException.
               value = Convert.ChangeType(value, GetFieldType(index), CultureInfo.CurrentCulture);
            }
            catch
            {
               throw new ArgumentException(Resources.InvalidOperationException_InvalidValueType, "value");
            }
         }

         // Uniqueness is tested by querying the source for an existing row with the same value.
         // Only types listed in the switch are supported; any other unique column type throws
         // InvalidOperationException.
         if (Columns[index].Unique && value != DBNull.Value)
         {
            NativeFieldType fieldType = NativeMethods.ToNativeType(Columns[index].DataType);

            // The filter text is built as "<column> = <literal>". For example, a string value
            // O'Brien becomes Name = 'O''Brien', because single quotes are doubled inside string
            // literals, and a date is written as DATE'yyyy-MM-dd HH:mm:ss' whatever the locale.
            StringBuilder builder = new StringBuilder(Columns[index].ColumnName, 100);
            switch (fieldType)
            {
               case NativeFieldType.Int16:
               case NativeFieldType.Int32:
               case NativeFieldType.Single:
               case NativeFieldType.Double:
                  builder.Append(" = ");
                  // Numbers are written under the invariant culture, so a Single or Double always
                  // renders with a period as its decimal separator.
                  builder.Append(Convert.ToString(value, CultureInfo.InvariantCulture));
                  break;

               case NativeFieldType.String:
               case NativeFieldType.Guid:
               case NativeFieldType.GlobalID:
                  builder.Append(" = '");
                  builder.Append(value.ToString().Replace("'", "''"));
                  builder.Append("'");
                  break;

               case NativeFieldType.Date:
                  builder.Append(" = DATE'");
                  builder.Append(((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                  builder.Append("'");
                  break;

               default:
                  throw new InvalidOperationException();
            }
              
            // Perform small query to look for existence value
            using (FeatureDataReader reader = new FeatureDataReader(FeatureSource, new QueryFilter(builder.ToString()), true, new string[] { Columns[index].ColumnName }))
            {               
               // Any row found counts as a duplicate, unless the value equals the one stored for
               // the record being edited, whose own row then matches the query.
               if (reader.Read() && (NativeHandle.IsInvalid
                  || !value.Equals(NativeMethods.Feature_GetValue(NativeHandle, ColumnMapping[index]))))
                  throw new ArgumentException(Resources.ArgumentException_FeatureRecordValueNonUnique, "value");
            }
         }
         
         // The value is only stored and the record marked updated after every check has passed, so
         // a rejected value leaves the pending edits as they were.
         Values[index] = value;
         Updated = true;
      }

      internal object[] Values
      {
         get
         {
            if (_values == null)
            {
               // Allocated lazily with one slot per mapped column, all null, which means "no edit
               // yet".
               _values = new object[ColumnMapping.Count];
               Array.Clear(_values, 0, ColumnMapping.Count);
            }
            return _values;
         }
      }

      internal uint GetChecksum()
      {
         return NativeMethods.Feature_GetChecksum(NativeHandle);
      }
   }
}
