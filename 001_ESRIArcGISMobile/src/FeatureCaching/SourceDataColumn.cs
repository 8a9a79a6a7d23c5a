using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Properties;
using ESRI.ArcGIS.Mobile.Native;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  /// <summary> An internal implementation of the <see cref="DataColumn"/> for source data. </summary>

  [DesignerCategory("code")]
  public sealed class SourceDataColumn : DataColumn
  {
    private FieldSchemaHandle _fieldSchemaHandle;
    private bool _isSystem;
    private Dictionary<int, IDomain> _domains;

    #region IField Members

    /// <summary>
    /// Builds a column from a name and type alone, with no native field schema behind it.
    /// </summary>
    internal SourceDataColumn(FeatureSourceSchema featureSourceSchema, string columnName, NativeFieldType nativeDataType)
    {
      FeatureSourceSchema = featureSourceSchema;
      _fieldSchemaHandle = new FieldSchemaHandle();

      ColumnName = columnName;
      Caption = columnName;


      NativeFieldType = nativeDataType;
      DataType = NativeMethods.FromNativeType(NativeFieldType);
      // Here only the geometry column counts as a system column. System columns report ColumnName
      // as their remote name and have no default or domain.
      _isSystem = (nativeDataType == NativeFieldType.Geometry);
      // Editability follows the schema's GeometryEditable flag instead of a field schema.
      ReadOnly = !FeatureSourceSchema.GeometryEditable;
      DefaultValue = DBNull.Value;
    }

    internal SourceDataColumn(FeatureSourceSchema featureSourceSchema, int ordinal)
    {
      FeatureSourceSchema = featureSourceSchema;
      _fieldSchemaHandle = NativeMethods.FeatureSourceSchema_GetFieldSchema(
        featureSourceSchema.NativeHandle, ordinal);

      // ColumnName is the client name. The remote name is read on demand in RemoteColumnName.
      ColumnName = NativeMethods.FieldSchema_GetClientName((IntPtr)_fieldSchemaHandle);
      NativeFieldType = NativeMethods.FieldSchema_GetNativeType((IntPtr)_fieldSchemaHandle);

      DataType = NativeMethods.FromNativeType(NativeFieldType);

      // Oid, Geometry and GlobalID columns are system columns.
      switch (NativeFieldType)
      {
        case NativeFieldType.Oid:
        case NativeFieldType.Geometry:
        case NativeFieldType.GlobalID:
          _isSystem = true;
          break;
      }

      Caption = NativeMethods.FieldSchema_GetAlias((IntPtr)_fieldSchemaHandle);
      // Falls back to ColumnName when the alias is null or empty.
      if (string.IsNullOrEmpty(Caption))
      {
        Caption = ColumnName;
      }

      if (DataType == typeof(string))
      {
        MaxLength = NativeMethods.FieldSchema_GetMaxLength((IntPtr)_fieldSchemaHandle);
      }

      AllowDBNull = NativeMethods.FieldSchema_IsNullable((IntPtr)_fieldSchemaHandle);
      ReadOnly = !NativeMethods.FieldSchema_IsEditable((IntPtr)_fieldSchemaHandle);

      DefaultValue = DBNull.Value;
      // Without subtypes, the default at position 0 applies to every row. With subtypes, only the
      // subtype column gets a column-level default; other columns keep DBNull here and are
      // resolved per subtype by GetDefaultValue.
      if (!featureSourceSchema.HasSubtypes)
      {
        DefaultValue = NativeMethods.FieldSchema_GetDefaultValue((IntPtr)_fieldSchemaHandle, 0);
      }
      else if (ordinal == featureSourceSchema.SubtypeColumnIndex)
      {
        DefaultValue = NativeMethods.FieldSchema_GetDefaultValue((IntPtr)_fieldSchemaHandle, 0);

        IsSubtype = true;
        // With no default from the schema, the subtype column defaults to code 0.
        if (DefaultValue == DBNull.Value)
          DefaultValue = 0;
      }
    }

    /// <summary> Indicates whether the column is a subtype column. </summary>
    /// <value> A <see cref="Boolean"/> value indicating whether the column is a subtype column. </value>
    public bool IsSubtype { get; private set; }

    #endregion

    internal FeatureSourceSchema FeatureSourceSchema { get; private set; }
    internal NativeFieldType NativeFieldType { get; private set; }

    /// <summary> Gets the remote column name.  </summary>
    /// <value> The remote name of the column. </value>
    internal string RemoteColumnName
    {
      get
      {
        if (_isSystem) return ColumnName;
        if (_fieldSchemaHandle.IsInvalid) return string.Empty;
        return NativeMethods.FieldSchema_GetName((IntPtr)_fieldSchemaHandle);
      }
    }
    /// <summary>
    /// Gets the default value for the column based on the subtype.
    /// </summary>
    /// <remarks>For columns based on a non-nullable type, getting the <see cref="DataColumn.DefaultValue"/>
    /// will throw an exception when the current default is <see cref="DBNull.Value"/>. It is recommended to
    /// use this method for getting default values.</remarks>
    /// <param name="subtypeValue">The subtype value with which to lookup the default value.</param>
    /// <returns>An <see cref="object"/> for this column and subtype.</returns>
    public object GetDefaultValue(object subtypeValue)
    {
      // No subtype code can be derived from DBNull. Other values must convert to Int32 or Convert
      // throws.
      if (subtypeValue == DBNull.Value)
        throw new ArgumentNullException();

      int subtypeCode = Convert.ToInt32(subtypeValue);
      return GetDefaultValue(subtypeCode);
    }

    /// <summary>
    /// Gets the default value for the column based on the subtype.
    /// </summary>
    /// <remarks>For columns based on a non-nullable type, getting the <see cref="DataColumn.DefaultValue"/>
    /// will throw an exception when the current default is <see cref="DBNull.Value"/>. It is recommended to
    /// use this method for getting default values.</remarks>
    /// <param name="subtypeCode">The subtype code with which to lookup the default value.</param>
    /// <returns>An <see cref="object"/> for this column and subtype.</returns>
    public object GetDefaultValue(int subtypeCode)
    {
      if (_isSystem || _fieldSchemaHandle.IsInvalid)
        return DBNull.Value;

      if (!FeatureSourceSchema.HasSubtypes)
        return DefaultValue;

      if (IsSubtype)
        return DefaultValue;

      // Find looks up the code through the Subtypes table's primary key. An unknown code yields
      // DBNull.
      DataRow subtypeRow = FeatureSourceSchema.Subtypes.Rows.Find(subtypeCode);
      if (subtypeRow == null)
        return DBNull.Value;

      // Native defaults are indexed by row position, not by code. For example, code 5 in the third
      // row reads default index 2.
      int ordinal = FeatureSourceSchema.Subtypes.Rows.IndexOf(subtypeRow);
      return NativeMethods.FieldSchema_GetDefaultValue((IntPtr)_fieldSchemaHandle, ordinal);
    }

    /// <summary>
    /// Gets the <see cref="IDomain"/> object for the column.
    /// </summary>
    /// <remarks>
    /// If there is no domain, this property will be null. For example, columns of type <see cref="Geometries.GeometryCollection"/>
    /// or administrative columns such as an OBJECTID field.
    /// </remarks>
    /// <param name="subtypeValue">The subtype value to lookup a domain.</param>
    /// <returns>An <see cref="IDomain"/> value or null if no domain exists.</returns>
    public IDomain GetDomain(object subtypeValue)
    {
      if (subtypeValue == DBNull.Value)
        return null;

      int subtypeCode = Convert.ToInt32(subtypeValue);
      return GetDomain(subtypeCode);
    }

    /// <summary>
    /// Gets the <see cref="IDomain"/> object for the column.
    /// </summary>
    /// <remarks>
    /// If there is no domain, this property will be null. For example, columns of type <see cref="Geometries.GeometryCollection"/>
    /// or administrative columns such as an OBJECTID field.
    /// </remarks>
    /// <param name="subtypeCode">The subtype code to lookup a domain.</param>
    /// <returns>An <see cref="IDomain"/> value or null if no domain exists.</returns>
    public IDomain GetDomain(int subtypeCode)
    {
      if (_isSystem || _fieldSchemaHandle.IsInvalid)
        return null;

      // Domains are loaded on the first call and cached by subtype code for the column's lifetime.
      if (_domains == null)
      {
        _domains = new Dictionary<int, IDomain>();

        DataTable table = FeatureSourceSchema.Subtypes;
        // The empty cache stays in place, so later calls skip loading and return null.
        if (table == null)
          return null;

        // The native domain index is the subtype row position, and the cache key is the code in
        // column 0 of that row.
        for(int i=0; i<table.Rows.Count; i++)
        {
          using (DomainSchemaHandle domainSchemaHandle = NativeMethods.FieldSchema_GetDomainSchema((IntPtr)this._fieldSchemaHandle, i))
          {
            // An invalid handle means this subtype has no domain for the column.
            if (domainSchemaHandle.IsInvalid)
              continue;

            DomainType type = NativeMethods.DomainSchema_GetType((IntPtr)domainSchemaHandle);
            string name = NativeMethods.DomainSchema_GetName((IntPtr)domainSchemaHandle);

            // Domain types other than coded and range are not cached, so they return null.
            switch (type)
            {
              case DomainType.CodedDomain:
                {
                  CodedValueDomain domain = new CodedValueDomain(name, this.DataType);

                  // Loading suspends notifications while filling. AcceptChanges then leaves the
                  // coded rows Unchanged.
                  domain.BeginLoadData();
                  int count =
                    NativeMethods.CodedDomainSchema_GetCodedValueSchemaCount((IntPtr)domainSchemaHandle);
                  for (int j = 0; j < count; j++)
                  {
                    DataRow codedValueRow = domain.NewRow();
                    using (CodedValueSchemaHandle handle =
                      NativeMethods.CodedDomainSchema_GetCodedValueSchema((IntPtr)domainSchemaHandle, j))
                    {
                      codedValueRow[0] = NativeMethods.CodedValueSchema_GetCode((IntPtr)handle);
                      codedValueRow[1] = NativeMethods.CodedValueSchema_GetLabel((IntPtr)handle);
                    }
                    domain.Rows.Add(codedValueRow);
                  }

                  domain.AcceptChanges();
                  domain.EndLoadData();

                  _domains.Add(Convert.ToInt32(table.Rows[i][0]), domain);
                }
                break;
              case DomainType.RangeDomain:
                {
                  object minObject = NativeMethods.RangeDomainSchema_GetMinValue((IntPtr)domainSchemaHandle);
                  object maxObject = NativeMethods.RangeDomainSchema_GetMaxValue((IntPtr)domainSchemaHandle);
                  RangeValueDomain domain = new RangeValueDomain(name, minObject, maxObject);
                  _domains.Add(Convert.ToInt32(table.Rows[i][0]), domain);
                }
                break;
            }
          }
        }
      }

      // Without subtypes every lookup uses key 0, whatever code is passed.
      int index = 0;
      if (FeatureSourceSchema.HasSubtypes)
        index = subtypeCode;

      IDomain domainValue = null;
      if (_domains.TryGetValue(index, out domainValue))
        return domainValue;

      return null;
    }

    internal string DomainValidationErrorMessage(object subtypeCode, object proposedValue)
    {
      // A DBNull subtype gives no domain, so the value passes unchecked.
      IDomain domain = GetDomain(subtypeCode);
      if (domain == null)
        return string.Empty;

      // Ignore null
      if (AllowDBNull && proposedValue == DBNull.Value)
        return string.Empty;

      // Check domain value
      if (!domain.Validate(proposedValue))
        return Resources.InvalidOperationException_InvalidValueDomain;


      // Passed everything, so return blank message
      return string.Empty;
    }
    protected override void Dispose(bool disposing)
    {
      try
      {
        // The handle is released only on an explicit Dispose, and the base dispose runs on every
        // path.
        if (!disposing) return;

        if (_fieldSchemaHandle != null)
          _fieldSchemaHandle.Dispose();
        _fieldSchemaHandle = null;
      }
      finally
      {
        base.Dispose(disposing);
      }
    }
  }
}
