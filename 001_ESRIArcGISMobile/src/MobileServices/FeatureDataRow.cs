/*
 * Typed data row for a feature table that reaches fid, global id, geometry and subtype columns
 * through the column indexes its FeatureDataTable records. A negative index means the table lacks
 * that column, and each accessor handles this in its own way: it throws, returns a fallback or
 * skips the write. Domains, default values and stored edit state are fetched from the owning
 * FeatureLayer, with the row's subtype code or fid as the key. Validation errors written as column
 * error text are turned back into ColumnErrorCode values by matching them against resource
 * strings.
 */
using System;
using System.Data;
using System.Diagnostics.CodeAnalysis;
using System.ComponentModel;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices.Transactions;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public class FeatureDataRow : DataRow
    {
        internal FeatureDataRow(System.Data.DataRowBuilder rowBuilder)
            : base(rowBuilder)
        {
        }

        public FeatureDataTable Table
        {
            // Null when the base table is not a FeatureDataTable, so every member below that goes
            // through Table depends on the row belonging to one.
            get { return base.Table as FeatureDataTable; }
        }

        public FeatureLayer FeatureLayer
        {
            get { return Table.FeatureLayer; }
        }

        /// <summary>
        /// Gets the cached ditor state.
        /// </summary>
        /// <value>The cached editor state.</value>
        public EditState StoredEditSate
        {
            // Looked up on the layer by this row's fid on each read; nothing is cached on the row.
            get { return this.FeatureLayer.GetStoredEditState(this.Fid); }
        }

        [Obsolete("Use StoredEditSate.")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public EditState CachedEditSate
        {
            get { return this.StoredEditSate; }
        }

        /// <summary>
        /// Gets the unique identifier associated with this feature.
        /// </summary>
        public int Fid
        {
            // The getter reads the column directly and casts it to int, while the setter below
            // skips the write when the table has no fid column.
            get { return (int)base[Table.FidColumnIndex]; }
            internal set
            {
                if (Table.FidColumnIndex >= 0)
                    base[Table.FidColumnIndex] = value;
            }
        }

        /// <summary>
        /// Gets the globally unique identifier for this feature.
        /// </summary>
        public GlobalId GlobalId
        {
            get 
            {
                // A table without a global id column yields GlobalId.Empty rather than an error.
                if (Table.GlobalIdColumnIndex < 0)
                    return GlobalId.Empty;
                return (GlobalId)base[Table.GlobalIdColumnIndex];
            }
            internal set
            {
                if (Table.GlobalIdColumnIndex >= 0)
                    base[Table.GlobalIdColumnIndex] = value;
            }
        }

        public Geometry Geometry
        {
            get 
            {
                // Unlike the fid and global id accessors, a missing geometry column throws on both
                // read and write.
                if (Table.GeometryColumnIndex < 0)
                    throw new InvalidOperationException(Resources.InvalidOperationException_MissingGeometryColumn); 
                return base[Table.GeometryColumnIndex] as Geometry;
            }
            set
            {
                if (Table.GeometryColumnIndex < 0)
                    throw new InvalidOperationException(Resources.InvalidOperationException_MissingGeometryColumn);
                base[Table.GeometryColumnIndex] = value;
            }
        }


        public object SubtypeCode
        {
            get
            {
                // The layer decides whether subtypes exist at all. If it has no subtype column,
                // the code is a boxed 0. If the layer has one but this table does not, the result
                // is DBNull.
                if (FeatureLayer.SubtypeColumnIndex < 0)
                    return 0;
                if (Table.SubtypeColumnIndex < 0)
                    return DBNull.Value;
                return base[Table.SubtypeColumnIndex];
            }
            set
            {
                // The setter ignores the value in both missing-column cases instead of throwing.
                if (FeatureLayer.SubtypeColumnIndex < 0)
                    return;
                if (Table.SubtypeColumnIndex < 0)
                    return;
                base[Table.SubtypeColumnIndex] = value;
            }
        }

        public IDomain GetDomain(int columnIndex)
        {
            // Index checked against the table's columns and then resolved to a name, so both
            // overloads reach the layer lookup with the same subtype code.
            if (columnIndex < 0 || columnIndex >= Table.Columns.Count)
                throw new ArgumentOutOfRangeException("columnIndex");
            return GetDomain(Table.Columns[columnIndex].ColumnName);
        }

        public IDomain GetDomain(string columnName)
        {
            return this.FeatureLayer.GetDomain(SubtypeCode, columnName);
        }

        public bool Validate()
        {
            Table.Validate(this);
            // Returns true when validation left errors on the row, and false when the row is
            // valid.
            return this.HasErrors;
        }

        public void ResetDefaultValues()
        {
            // A layer with subtypes needs the subtype column in this table, because defaults
            // depend on the subtype code.
            if (this.FeatureLayer.SubtypeColumnIndex >= 0 && Table.SubtypeColumnIndex < 0)
                throw new InvalidOperationException(Resources.InvalidOperationException_MissingSubtypColumn);
            Table.SetDefaultValues(this, SubtypeCode);
        }


        /// <summary>
        /// Works by exact text comparison with the resource messages, so it only recognizes errors
        /// whose text matches those resources. Several geometry messages map to InvalidGeometry, an
        /// empty or null error means NoError, and any other text becomes UnknownError.
        /// </summary>
        public ColumnErrorCode GetColumnErrorCode(DataColumn column)
        {
            string error = GetColumnError(column);
            if (string.IsNullOrEmpty(error))
                return ColumnErrorCode.NoError;
            if (error == Resources.InvalidOperationException_InvalidNullValue)
                return ColumnErrorCode.NullValueNotAllowed;
            if (error == Resources.InvalidOperationException_InvalidValueType)
                return ColumnErrorCode.InvalidType;
            if (error == Resources.InvalidOperationException_InvalidSubtype)
                return ColumnErrorCode.InvalidSubtype;
            if (error == Resources.InvalidOperationException_InvalidNullGeometry)
                return ColumnErrorCode.InvalidGeometry;
            if (error == Resources.InvalidOperationException_InvalidEmptyGeometry)
                return ColumnErrorCode.InvalidGeometry;
            if (error == Resources.InvalidOperationException_InvalidGeometryType)
                return ColumnErrorCode.InvalidGeometry;
            if (error == Resources.InvalidOperationException_InvalidGeometry)
                return ColumnErrorCode.InvalidGeometry;
            if (error == Resources.InvalidOperationException_InvalidGeometryExtent)
                return ColumnErrorCode.InvalidGeometry;
            if (error == Resources.InvalidOperationException_StringColumnLength)
                return ColumnErrorCode.InvalidStringLength;
            if (error == Resources.InvalidOperationException_InvalidValueDomain)
                return ColumnErrorCode.InvalidDomainValue;
            return ColumnErrorCode.UnknownError;
        }

        public ColumnErrorCode GetColumnErrorCode(int columnIndex)
        {
            // A bad index or name fails in the Columns indexer before any error text is read.
            DataColumn column = Table.Columns[columnIndex];
            return GetColumnErrorCode(column);
        }

        public ColumnErrorCode GetColumnErrorCode(string columnName)
        {
            DataColumn column = Table.Columns[columnName];
            return GetColumnErrorCode(column);
        }
    }

}
