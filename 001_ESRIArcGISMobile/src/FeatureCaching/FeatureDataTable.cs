using System;
using System.ComponentModel;
using System.Data;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Features of a feature source held in memory as rows, to be edited and saved back with
    /// <see cref="FeatureSource.SaveEdits"/>. New rows get a new fid, global id and the default
    /// subtype; each change is checked against the source's domains and shown as a column error.
    /// </summary>
    [DesignTimeVisible(false)]
    [DesignerCategory("code")]
    public class FeatureDataTable : DataTable
    {
        private bool _inDataLoad;

        private FeatureDataTable()
        {
        }

        /// <summary>
        /// A table holding what the reader returns.
        /// </summary>
        public FeatureDataTable(FeatureDataReader reader)
        {
            if (reader == null)
            {
                throw new ArgumentNullException("reader");
            }
            FeatureSource = reader.FeatureSource;
            TableName = FeatureSource.Name;
            Namespace = FeatureSource.Namespace;
            _inDataLoad = true;
            try
            {
                BeginLoadData();
                Load(reader, LoadOption.OverwriteChanges);
                DefineIdColumns();
                EndLoadData();
            }
            finally
            {
                _inDataLoad = false;
            }
            // Clears the row errors that loading left on the id columns.
            AcceptChanges();
        }

        /// <summary>
        /// An empty table with the columns of the feature source.
        /// </summary>
        public FeatureDataTable(FeatureSource featureSource)
        {
            if (featureSource == null)
            {
                throw new ArgumentNullException("featureSource");
            }
            FeatureSource = featureSource;
            TableName = featureSource.Name;
            Namespace = FeatureSource.Namespace;
            foreach (SourceDataColumn column in featureSource.Columns)
            {
                DataColumn clone = new DataColumn(column.ColumnName, column.DataType);
                clone.AllowDBNull = column.AllowDBNull;
                clone.Caption = column.Caption;
                clone.MaxLength = column.MaxLength;
                clone.ReadOnly = column.ReadOnly;
                Columns.Add(clone);
            }
            DefineIdColumns();
        }

        /// <summary>
        /// Kept in the extended properties, so it follows the table when DataTable copies it.
        /// </summary>
        public FeatureSource FeatureSource
        {
            get { return ExtendedProperties["FeatureSource"] as FeatureSource; }
            internal set { ExtendedProperties["FeatureSource"] = value; }
        }

        public int SubtypeColumnIndex
        {
            get { return Columns.IndexOf(FeatureSource.SubtypeColumnName); }
        }

        public int DisplayColumnIndex
        {
            get { return Columns.IndexOf(FeatureSource.DisplayColumnName); }
        }

        public int GeometryColumnIndex
        {
            get { return Columns.IndexOf(FeatureSource.GeometryColumnName); }
        }

        public int FidColumnIndex
        {
            get { return Columns.IndexOf(FeatureSource.FidColumnName); }
        }

        public int GlobalIdColumnIndex
        {
            get { return Columns.IndexOf(FeatureSource.GlobalIdColumnName); }
        }

        public new FeatureDataRow NewRow()
        {
            return (FeatureDataRow)base.NewRow();
        }

        public new FeatureDataRow this[int index]
        {
            get { return Rows[index] as FeatureDataRow; }
        }

        public override DataTable Clone()
        {
            FeatureDataTable clone = (FeatureDataTable)base.Clone();
            clone.FeatureSource = FeatureSource;
            return clone;
        }

        protected override DataTable CreateInstance()
        {
            return new FeatureDataTable();
        }

        protected override Type GetRowType()
        {
            return typeof(FeatureDataRow);
        }

        protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
        {
            // Rows built while loading come from the source itself and are taken as they are.
            if (!_inDataLoad && !FeatureSource.AllowNew)
            {
                throw new InvalidOperationException(Properties.Resources.InvalidOperationException_CannotCreateNewRow);
            }
            FeatureDataRow row = new FeatureDataRow(builder);
            if (_inDataLoad)
            {
                return row;
            }
            if (FidColumnIndex >= 0)
            {
                row.Fid = FeatureSource.GetNewFID();
            }
            if (GlobalIdColumnIndex >= 0)
            {
                row.GlobalId = FeatureSource.GetNewGlobalId();
            }
            if (SubtypeColumnIndex >= 0)
            {
                row[SubtypeColumnIndex] = FeatureSource.Schema.DefaultSubtypeValue ?? DBNull.Value;
                SetDefaultValues(row, row[SubtypeColumnIndex]);
            }
            return row;
        }

        /// <summary>
        /// Sets a column error on each value the feature source does not accept, and clears it on
        /// the others.
        /// </summary>
        internal void Validate(FeatureDataRow row)
        {
            if (_inDataLoad)
            {
                return;
            }
            object subtypeCode = SubtypeColumnIndex >= 0 ? row[SubtypeColumnIndex] : null;
            for (int i = 0; i < Columns.Count; i++)
            {
                row.SetColumnError(i, FeatureSource.ValueValidationErrorMessage(subtypeCode, Columns[i].ColumnName, row[i]));
            }
        }

        /// <summary>
        /// Gives the row's editable attribute columns the defaults of the subtype.
        /// </summary>
        internal void SetDefaultValues(DataRow row, object subtypeCodeObject)
        {
            if (subtypeCodeObject == null || subtypeCodeObject == DBNull.Value)
            {
                return;
            }
            int subtypeCode = Convert.ToInt32(subtypeCodeObject);
            ReadOnlyColumnCollection sourceColumns = FeatureSource.Columns;
            for (int i = 0; i < Columns.Count; i++)
            {
                if (Columns[i].ReadOnly || i == SubtypeColumnIndex || i == FidColumnIndex || i == GeometryColumnIndex || i == GlobalIdColumnIndex)
                {
                    continue;
                }
                SourceDataColumn column = sourceColumns[Columns[i].ColumnName];
                if (column != null)
                {
                    FeatureSource.SetDefaultValue(row, i, column, subtypeCode);
                }
            }
        }

        /// <summary>
        /// True when every column of the feature source is in this table (by name).
        /// </summary>
        internal bool ValidateSchema()
        {
            foreach (SourceDataColumn column in FeatureSource.Columns)
            {
                if (!Columns.Contains(column.ColumnName))
                {
                    return false;
                }
            }
            return true;
        }

        private void DefineIdColumns()
        {
            DataColumn fidColumn = null;
            if (FidColumnIndex >= 0)
            {
                fidColumn = Columns[FidColumnIndex];
                fidColumn.Unique = true;
                fidColumn.AllowDBNull = false;
                fidColumn.ReadOnly = true;
            }
            if (GlobalIdColumnIndex >= 0)
            {
                DataColumn globalIdColumn = Columns[GlobalIdColumnIndex];
                globalIdColumn.Unique = true;
                globalIdColumn.ReadOnly = true;
            }
            if (fidColumn != null)
            {
                PrimaryKey = new DataColumn[] { fidColumn };
            }
        }
    }
}
