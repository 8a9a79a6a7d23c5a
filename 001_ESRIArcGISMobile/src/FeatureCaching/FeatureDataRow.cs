using System;
using System.Data;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Represents a row of data for a single field.
    /// </summary>
    public class FeatureDataRow : DataRow
    {
        internal FeatureDataRow(DataRowBuilder rowBuilder)
            : base(rowBuilder) {}

        /// <summary>
        /// Gets the associated <see cref="FeatureDataTable" />.
        /// </summary>
        public new FeatureDataTable Table
        {
            // Table is null when the owning table is not a FeatureDataTable, and every member
            // below that goes through Table then fails.
            get { return base.Table as FeatureDataTable; }
        }

        /// <summary>
        /// Gets the associated <see cref="FeatureSource" />.
        /// </summary>
        public FeatureSource FeatureSource
        {
            get { return Table.FeatureSource; }
        }

        /// <summary>
        /// Gets the feature edit state.
        /// </summary>
        public EditState StoredEditSate
        {
            get { return FeatureSource.GetStoredEditState(Fid); }
        }

        /// <summary>
        /// Gets or sets the feature object identifier value.
        /// </summary>
        public int Fid
        {
            // Unlike the setter, the getter has no column check, so reading Fid needs an FID
            // column in the table.
            get { return (int)base[Table.FidColumnIndex]; }
            internal set
            {
                // A table with no FID column silently ignores the assignment.
                if (Table.FidColumnIndex >= 0)
                    base[Table.FidColumnIndex] = value;
            }
        }

        /// <summary>
        /// Gets or sets the feature global identifier value.
        /// </summary>
        public GlobalId GlobalId
        {
            get
            {
                // Rows of a table without a GlobalId column report GlobalId.Empty instead of
                // throwing.
                if (Table.GlobalIdColumnIndex >= 0)
                    return (GlobalId)base[Table.GlobalIdColumnIndex];
                return GlobalId.Empty;
            }
            internal set
            {
                if (Table.GlobalIdColumnIndex >= 0)
                    base[Table.GlobalIdColumnIndex] = value;
            }
        }

        /// <summary>
        /// Gets or sets the feature geometry.
        /// </summary>
        public Geometry Geometry
        {
            get
            {
                // Throwing here lets callers tell a table with no geometry column apart from a row
                // whose geometry is null.
                if (Table.GeometryColumnIndex < 0)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_MissingGeometryColumn);

                // A DBNull or non-Geometry value comes back as null.
                return base[Table.GeometryColumnIndex] as Geometry;
            }
            set
            {
                if (Table.GeometryColumnIndex < 0)
                    throw new InvalidOperationException(Properties.Resources.InvalidOperationException_MissingGeometryColumn);

                base[Table.GeometryColumnIndex] = value;
            }
        }

        /// <summary>
        /// Gets or sets the feature subtype code value.
        /// </summary>
        public object SubtypeCode
        {
            get
            {
                // When the source schema has no subtypes, every row reports 0. When the schema has
                // subtypes but this table lacks the column, the row reports DBNull.
                if (FeatureSource.Schema.SubtypeColumnIndex < 0)
                    return 0;

                if (Table.SubtypeColumnIndex < 0)
                    return DBNull.Value;

                return base[Table.SubtypeColumnIndex];
            }
            set
            {
                // In both of the cases the getter handles, the assignment is silently dropped.
                if (FeatureSource.Schema.SubtypeColumnIndex < 0)
                    return;

                if (Table.SubtypeColumnIndex < 0)
                    return;

                base[Table.SubtypeColumnIndex] = value;
            }
        }

        /// <summary>
        /// Gets the associated domain of the column index.
        /// </summary>
        /// <param name="columnIndex">The column index whose domain to retrieve.</param>
        /// <returns>
        /// The associated <see cref="IDomain" />. If the value is <c>null</c> then no domain exist for the column index.
        /// </returns>
        public IDomain GetDomain(int columnIndex)
        {
            // The range check comes first, so a bad index raises ArgumentOutOfRangeException
            // naming the parameter.
            if (columnIndex < 0 || columnIndex >= Table.Columns.Count)
                throw new ArgumentOutOfRangeException("columnIndex");

            return GetDomain(Table.Columns[columnIndex].ColumnName);
        }

        /// <summary>
        /// Gets the associated domain of the column name.
        /// </summary>
        /// <param name="columnName">The column name whose domain to retrieve.</param>
        /// <returns>
        /// The associated <see cref="IDomain" />. If the value is <c>null</c> then no domain exist for the column name.
        /// </returns>
        public IDomain GetDomain(string columnName)
        {
            // The column is looked up in the source schema by name, and the domain depends on
            // SubtypeCode, so changing the subtype can change the domain a column uses.
            return FeatureSource.Schema.Columns[columnName].GetDomain(SubtypeCode);
        }

        /// <summary>
        /// Validates the feature row.
        /// </summary>
        /// <returns><c>true</c> if the feature has errors, otherwise <c>false</c>.</returns>
        /// <remarks>
        /// The validation result will be reported by the attached event handler to the table's <see cref="FeatureDataTable.ColumnChanging"/> event.
        /// </remarks>
        public bool Validate()
        {
            // The result is read from the row's DataRow error state, which Table.Validate sets.
            Table.Validate(this);
            return HasErrors;
        }

        /// <summary>
        /// Reset the field values by recalculating the default values.
        /// </summary>
        /// <remarks>
        /// Calling this method will calculate the default values and assign existing field values.
        /// </remarks>
        public void ResetDefaultValues()
        {
            // Without the subtype column, SubtypeCode would be DBNull, so defaults could not be
            // chosen for the subtype.
            if (FeatureSource.Schema.SubtypeColumnIndex >= 0 && Table.SubtypeColumnIndex < 0)
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_MissingSubtypColumn);

            Table.SetDefaultValues(this, SubtypeCode);
        }

        /// <summary>
        /// Gets the error code for this Column in the row.
        /// </summary>
        /// <param name="column">The column.</param>
        /// <returns>A <see cref="ColumnErrorCode" /> value.</returns>
        public ColumnErrorCode GetColumnErrorCode(DataColumn column)
        {
            // Error text is matched exactly against the resource strings. Text that matches none
            // of them maps to UnknownError, and the five geometry messages all map to
            // InvalidGeometry.
            string s = GetColumnError(column);
            if (string.IsNullOrEmpty(s))
                return ColumnErrorCode.NoError;
            else if (s == Properties.Resources.InvalidOperationException_InvalidNullValue)
                return ColumnErrorCode.NullValueNotAllowed;
            else if (s == Properties.Resources.InvalidOperationException_InvalidValueType)
                return ColumnErrorCode.InvalidType;
            else if (s == Properties.Resources.InvalidOperationException_InvalidSubtype)
                return ColumnErrorCode.InvalidSubtype;
            else if (s == Properties.Resources.InvalidOperationException_InvalidNullGeometry)
                return ColumnErrorCode.InvalidGeometry;
            else if (s == Properties.Resources.InvalidOperationException_InvalidEmptyGeometry)
                return ColumnErrorCode.InvalidGeometry;
            else if (s == Properties.Resources.InvalidOperationException_InvalidGeometryType)
                return ColumnErrorCode.InvalidGeometry;
            else if (s == Properties.Resources.InvalidOperationException_InvalidGeometry)
                return ColumnErrorCode.InvalidGeometry;
            else if (s == Properties.Resources.InvalidOperationException_InvalidGeometryExtent)
                return ColumnErrorCode.InvalidGeometry;
            else if (s == Properties.Resources.InvalidOperationException_StringColumnLength)
                return ColumnErrorCode.InvalidStringLength;
            else if (s == Properties.Resources.InvalidOperationException_InvalidValueDomain)
                return ColumnErrorCode.InvalidDomainValue;
            else
                return ColumnErrorCode.UnknownError;
        }

        /// <summary>
        /// Gets the error code for this Column in the row.
        /// </summary>
        /// <param name="columnIndex">The ordinal of the column.</param>
        /// <returns>A <see cref="ColumnErrorCode" /> value.</returns>
        public ColumnErrorCode GetColumnErrorCode(int columnIndex)
        {
            DataColumn column = Table.Columns[columnIndex];
            return GetColumnErrorCode(column);
        }

        /// <summary>
        /// Gets the error code for this Column in the row.
        /// </summary>
        /// <param name="columnName">Name of the column.</param>
        /// <returns>A <see cref="ColumnErrorCode" /> value.</returns>
        public ColumnErrorCode GetColumnErrorCode(string columnName)
        {
            // An unknown name gives a null column here.
            DataColumn column = Table.Columns[columnName];
            return GetColumnErrorCode(column);
        }
    }
}
