using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;

using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
	/// <summary>
	/// Represnets the struture and data of a mobile feature layer.
	/// </summary>
	/// <remarks>
	/// The primary constructors, <see cref="FeatureDataTable(FeatureLayer)"/> and
	/// <see cref="FeatureDataTable(FeatureDataReader)"/> provide two ways of creating
	/// a feature data table. The <see cref="FeatureDataTable(FeatureLayer)"/> constuctor
	/// returns a <see cref="FeatureDataTable"/> for a feature layer with no data records.
	/// The <see cref="FeatureDataTable(FeatureDataReader)"/> constructor returns a <see
	/// cref="FeatureDataTable"/> with schema and records based on a <see
	/// cref="FeatureDataReader"/> instance. <see cref="FeatureDataReader"/> instances are
	/// returned from the <see cref="FeatureLayer.ExecuteReader()"/> and <see
	/// cref="FeatureLayer.ExecuteReader(QueryFilter)"/> methods.
	///
	/// <para><see cref="FeatureDataTable"/> inherits from <see cref="DataTable"/>. See
	/// <see cref="DataTable"/> for details on the properties and methods you can use to
	/// access and manipulate feature data.
	/// </para>
	/// </remarks>
	[DesignTimeVisible(false)]
	[DesignerCategory("code")]
	public class FeatureDataTable : DataTable
	{
		/// <summary>
		/// The index maps each geometry's envelope to the row's Fid, so it is only built when the
		/// Fid column exists and is unique.
		/// </summary>
		SpatialIndex<object> m_spatialIndex;
		/// <summary>
		/// Cached union of all non-deleted geometries; reset to null whenever rows or geometries
		/// change so the next read rebuilds it.
		/// </summary>
		Envelope m_extent;
		/// <summary>
		/// Set only while Load runs, so bulk loading skips the AllowNew check and per-row
		/// validation.
		/// </summary>
		bool m_inDataLoad;

		/// <summary>
		/// Used by CreateInstance; the caller must set FeatureLayer before anything reads the
		/// column index properties.
		/// </summary>
		FeatureDataTable()
		{ }

		/// <summary>
		/// Create a in-memory instance from a <see cref="FeatureDataReader"/>.
		/// </summary>
		/// <remarks>
		/// When you call this contructor, a new copy of the data in the <see
		/// cref="FeatureDataReader"/> is copied into a new <see cref="FeatureDataTable"/>.
		/// Changes that are made to data in the data table are not disclosed to the
		/// <see cref="FeatureLayer.SaveEdits(FeatureDataTable, SaveFeaturesOptions)"/> 
		/// method.
		/// </remarks>
		public FeatureDataTable(FeatureDataReader reader)
		{
			if (reader == null)
				throw new ArgumentNullException("reader");

			FeatureLayer = reader.FeatureLayer;
			TableName = FeatureLayer.Name;
			Namespace = FeatureLayer.Namespace;

			// BeginLoadData suspends constraints and notifications, so DefineIdColumn can mark the
			// Fid and GlobalID columns unique before EndLoadData checks them.
			BeginLoadData();
			Load(reader, LoadOption.OverwriteChanges);
			DefineIdColumn();
			EndLoadData();

			// Clear row errors on the Fid and GlobalID columns
			// created by the Load method.
			AcceptChanges();

			// Monitor schema changes to tear down cached data on 
			// columns such as Fid and Geometry. This also
			// woks for classes that derive from FeatureDataTable.
			Columns.CollectionChanged += 
				new CollectionChangeEventHandler(OnColumnsCollectionChanged);
		}

		/// <summary>
		/// Create an in-memory instance from a <see cref="FeatureLayer"/>.
		/// </summary>
		/// <remarks>
		/// When you call this contructor, the data table returns contains no data, but
		/// it has the same schema as the table/layer used to create it.
		/// You can add new feature records to the data table and then call
		/// <see cref="FeatureLayer.SaveEdits(FeatureDataTable, SaveFeaturesOptions)"/> 
		/// to add those features to the layer.
		/// </remarks>
		public FeatureDataTable(FeatureLayer featureLayer)
		{
			// There is no null check here, so a null layer fails with a null reference on the next
			// line.
			FeatureLayer = featureLayer;
			TableName = FeatureLayer.Name;
			Namespace = FeatureLayer.Namespace;
			ReadOnlyColumnCollection columns = featureLayer.Columns;
			for (int i = 0; i < columns.Count; i++)
			{
				Columns.Add(CloneDataColumn(columns[i]));
			}
			DefineIdColumn();
		}

		public virtual bool AllowModify
		{
			get
			{
				return FeatureLayer.AllowModify;
			}
		}

		/// <inheritdoc/>
		protected override DataTable CreateInstance()
		{
			return new FeatureDataTable();
		}

		/// <inheritdoc/>
		protected override Type GetRowType()
		{
			return typeof(FeatureDataRow);
		}

		/// <inheritdoc/>
		protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
		{
			// Rows built while loading bypass AllowNew, since they come from the layer itself.
			if (!m_inDataLoad && !FeatureLayer.AllowNew)
				throw new System.InvalidOperationException(Properties.Resources.InvalidOperationException_CannotCreateNewRow);

			// FeatureDataRow creates the default data for Fid,
			// GUID, Shape, and Subtype in its constructor.
			FeatureDataRow dataRow = new FeatureDataRow(builder);
			// A row without a proposed version has no pending values to fill in or validate, so it
			// is returned as built.
			if (!dataRow.HasVersion(DataRowVersion.Proposed))
				return dataRow;

			// Only a row with no Fid yet is new, so a fresh Fid, GlobalID and default subtype are
			// given only then.
			if (dataRow[dataRow.Table.FidColumnIndex] == DBNull.Value)
			{
				dataRow.Fid = FeatureLayer.GetNewFID();
				dataRow.GlobalId = FeatureLayer.GetNewGlobalId();
				dataRow.SubtypeCode = FeatureLayer.DefaultSubtypeValue;
			}
			Validate(dataRow);

			return dataRow;
		}

		/// <summary>
		/// Every column's error is set from the layer's rule for the row's subtype; during a load
		/// no errors are recorded.
		/// </summary>
		internal void Validate(FeatureDataRow dataRow)
		{
			if (m_inDataLoad)
				return;

			for (int i = 0; i < Columns.Count; i++)
			{
				dataRow.SetColumnError(i, FeatureLayer.ValidateValue(
					dataRow.SubtypeCode, Columns[i].ColumnName, dataRow[i]));
			}
		}

		/// <inheritdoc/>
		public override void Load(IDataReader reader, LoadOption loadOption, FillErrorEventHandler errorHandler)
		{
			if (reader == null)
				throw new ArgumentNullException("reader");

			FeatureDataReader dataReader = reader as FeatureDataReader;
			if (dataReader == null)
				throw new System.ArgumentException(Properties.Resources.ArgumentException_InvalidDataReader, "reader");

			// The flag must be set before base.Load creates rows, because NewRowFromBuilder reads
			// it.
			m_inDataLoad = true;
			dataReader.Reset();
			dataReader.ReadOnly = true;
			try
			{
				// Any exception from the base load is passed on to the caller after the rows read
				// so far are kept.
				try
				{
					base.Load(reader, loadOption, errorHandler);
				}
				catch (System.Exception)
				{
					throw;
				}
			}
			finally
			{
				// Restored in finally so a failed load never leaves the reader read-only or the
				// table stuck in load mode.
				dataReader.ReadOnly = false;
				m_inDataLoad = false;
			}
		}

		/// <inheritdoc/>
		public override DataTable Clone()
		{
			DataTable clone = base.Clone();
			FeatureDataTable featureClone = clone as FeatureDataTable;
			// The layer lives in ExtendedProperties and is set again here, so the clone resolves
			// the same column names.
			featureClone.FeatureLayer = this.FeatureLayer;
			return featureClone;
		}

		public FeatureLayer FeatureLayer
		{
			get
			{
				// Stored in ExtendedProperties rather than a field, so it follows the table
				// through DataTable copying.
				return ExtendedProperties["FeatureLayer"] as FeatureLayer;
			}
			internal set
			{
				ExtendedProperties["FeatureLayer"] = value;
			}
		}

		void DefineIdColumn()
		{
			DataColumn fidColumn = null;
			// Both the layer and this table must have the column; an index of -1 leaves the column
			// as null.
			if (FeatureLayer.FidColumnIndex >= 0 && FidColumnIndex >= 0)
			{
				fidColumn = Columns[FidColumnIndex];
				fidColumn.Unique = true;
				fidColumn.AllowDBNull = false;
				fidColumn.ReadOnly = true;
			}

			DataColumn globalIdColumn = null;
			if (FeatureLayer.GlobalIdColumnIndex >= 0 && GlobalIdColumnIndex >= 0)
			{
				globalIdColumn = Columns[GlobalIdColumnIndex];
				globalIdColumn.Unique = true;
				globalIdColumn.AllowDBNull = false;
				globalIdColumn.ReadOnly = true;
			}

			// When no Fid column is found the key array holds a single null entry.
			PrimaryKey = new DataColumn[]{fidColumn};
		}

		DataColumn CloneDataColumn(DataColumn other)
		{
			DataColumn clone = new DataColumn();

			clone.AllowDBNull = other.AllowDBNull;
			clone.AutoIncrement = other.AutoIncrement;
			clone.AutoIncrementSeed = other.AutoIncrementSeed;
			clone.AutoIncrementStep = other.AutoIncrementStep;
			clone.Caption = other.Caption;
			clone.ColumnMapping = other.ColumnMapping;
			clone.ColumnName = other.ColumnName;
			clone.DataType = other.DataType;
			clone.DateTimeMode = other.DateTimeMode;
			clone.DefaultValue = other.DefaultValue;
			clone.Expression = other.Expression;
			clone.MaxLength = other.MaxLength;
			clone.Namespace = other.Namespace;
			clone.Prefix = other.Prefix;
			clone.ReadOnly = other.ReadOnly;
			clone.Unique = other.Unique;
			foreach (object key in other.ExtendedProperties.Keys)
			{
				clone.ExtendedProperties[key] = other.ExtendedProperties[key];
			}
			return clone;
		}

		public int SubtypeColumnIndex
		{
			get
			{
				return Columns.IndexOf(FeatureLayer.SubtypeColumnName);
			}
		}

		public int DisplayColumnIndex
		{
			get
			{
				return Columns.IndexOf(FeatureLayer.DisplayColumnName);
			}
		}

		public int GeometryColumnIndex
		{
			get
			{
				return Columns.IndexOf(FeatureLayer.GeometryColumnName);
			}
		}

		public int FidColumnIndex
		{
			get
			{
				return Columns.IndexOf(FeatureLayer.FidColumnName);
			}
		}

		public int GlobalIdColumnIndex
		{
			get
			{
				return Columns.IndexOf(FeatureLayer.GlobalIdColumnName);
			}
		}

		/// <summary>
		/// Null or DBNull subtype leaves the row untouched; otherwise every editable attribute
		/// column known to the layer is reset to that subtype's default.
		/// </summary>
		internal void SetDefaultValues(DataRow row, object subtypeCodeObject)
		{
			if (subtypeCodeObject == null || subtypeCodeObject == DBNull.Value)
				return;

			int subtypeCode = Convert.ToInt32(subtypeCodeObject);

			for (int i = 0; i < Columns.Count; i++)
			{
				// Read-only, key, subtype and geometry columns are never overwritten by subtype
				// defaults.
				if (Columns[i].ReadOnly)
					continue;

				if (i == SubtypeColumnIndex)
					continue;

				if (i == FidColumnIndex)
					continue;

				if (i == GeometryColumnIndex)
					continue;

				if (i == GlobalIdColumnIndex)
					continue;

				if (!FeatureLayer.Columns.Contains(Columns[i].ColumnName))
					continue;

				object defaultValue = FeatureLayer.GetDefaultValue(subtypeCode, Columns[i].ColumnName);
				// A missing default is stored as DBNull, since a DataRow cell cannot hold null.
				if (defaultValue == null)
					defaultValue = System.DBNull.Value;
				row[i] = defaultValue;
			}
		}

		/// <inheritdoc/>
		protected override void OnColumnChanging(DataColumnChangeEventArgs e)
		{
			try
			{
				// Fid and GlobalID values are generated, not user data, so they are not checked
				// against layer rules.
				if (IsFidColumn(e.Column))
					return;

				if (IsGlobalIdColumn(e.Column))
					return;

				FeatureDataRow row = e.Row as FeatureDataRow;
            
				// The error is set before base handling, so an invalid value is still accepted but
				// flagged on the row.
				e.Row.SetColumnError(e.Column, FeatureLayer.ValidateValue(
					row.SubtypeCode, e.Column.ColumnName, e.ProposedValue));
			}
			finally
			{
				// Runs in finally so ColumnChanging subscribers still get the event after the
				// early returns above.
				base.OnColumnChanging(e);
			}
		}

		/// <inheritdoc/>
		protected override void OnColumnChanged(DataColumnChangeEventArgs e)
		{
			try
			{
				if (IsGeometryColumn(e.Column))
				{
					// A changed geometry can move its envelope, so the index and extent are
					// dropped and rebuilt lazily.
					m_spatialIndex = null;
					m_extent = null;
					return;
				}
				else if (IsSubtypeColumn(e.Column))
				{
					// Changing the subtype replaces the editable attributes with the new subtype's
					// defaults.
					SetDefaultValues(e.Row, e.ProposedValue);
					return;
				}
			}
			finally
			{
				base.OnColumnChanged(e);
			}
		}

		/// <inheritdoc/>
		protected override void OnRowChanged(DataRowChangeEventArgs e)
		{
			try
			{
				// Only an added row invalidates the caches here; geometry edits are handled in
				// OnColumnChanged.
				if (e.Action == DataRowAction.Add)
				{
					m_spatialIndex = null;
					m_extent = null;
					return;
				}
			}
			finally
			{
				base.OnRowChanged(e);
			}
		}

		/// <inheritdoc/>
		protected override void OnRowChanging(DataRowChangeEventArgs e)
		{
			base.OnRowChanging(e);
		}

		/// <inheritdoc/>
		protected override void OnRowDeleted(DataRowChangeEventArgs e)
		{
			m_spatialIndex = null;
			m_extent = null;
			base.OnRowDeleted(e);
		}

		/// <summary>
		/// Gets the geographical bounds of the features in this table. Returns
		/// <b>null</b> if this table cannot contain spatial data.
		/// </summary>
		/// <remarks>
		/// <para>
		/// If you inflate rows in a table progressively, cache the extent rather
		/// and call this property everytime you add more rows to the tabble.
		/// </para>
		/// </remarks>
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Obsolete("Use Extent instead.")]
		public Envelope Envelope
		{
			get
			{
				return Extent;
			}
		}

		/// <summary>
		/// Gets the geographical bounds of the features in this table. Returns
		/// <b>null</b> if this table cannot contain spatial data.
		/// </summary>
		/// <remarks>
		/// <para>
		/// If you inflate rows in a table progressively, cache the extent rather
		/// and call this property everytime you add more rows to the tabble.
		/// </para>
		/// </remarks>
		public Envelope Extent
		{
			// Null when the table has no geometry column, and also when no row has a geometry.
			get
			{
				if (GeometryColumnIndex < 0)
					return null;

				// Rebuilding the index also recomputes the extent, so the loop below runs only
				// when no index could be built.
				RefreshIndex();
				if (m_extent == null)
				{
					foreach (DataRow row in Rows)
					{
						if (row.RowState == DataRowState.Deleted)
							continue;
						Geometry geometry = row[GeometryColumnIndex] as Geometry;
						if (geometry == null)
							continue;
						Envelope envelope = geometry.GetExtent();
						if (m_extent == null)
							m_extent = envelope;
						else
							m_extent.Union(envelope);
					}
				}
				return m_extent;
			}
		}

		/// <summary>
		/// Builds the index only when it is missing; the index is discarded if the Fid column is
		/// missing or not unique, since lookups go back by Fid.
		/// </summary>
		void RefreshIndex()
		{
			if (FidColumnIndex < 0 || GeometryColumnIndex < 0)
			{
				m_spatialIndex = null;
				return;
			}
			if (!Columns[FidColumnIndex].Unique)
			{
				m_spatialIndex = null;
				return;
			}

			if (m_spatialIndex != null)
				return;

			// The extent is recomputed together with the index so both describe the same rows.
			m_extent = null;
			m_spatialIndex = new SpatialIndex<object>();
			foreach (DataRow row in Rows)
			{
				if (row.RowState == DataRowState.Deleted)
					continue;
				Geometry geometry = row[GeometryColumnIndex] as Geometry;
				if (geometry == null)
					continue;
				Envelope envelope = geometry.GetExtent();
				if (m_extent == null)
					m_extent = envelope;
				else
					m_extent.Union(envelope);
				m_spatialIndex.Insert(envelope, row[FidColumnIndex]);
			}
		}

		/// <summary>
		/// Returns rows from the table with geometry that intersects the specified geographical
		/// extent. Returns <b>null</b> if the table cannot contain spatial data.
		/// </summary>
		/// <remarks>
		/// <para>
		/// If you inflate rows in a table progressively, cache the envelope rather
		/// and call this method each time you add more rows to the tabble.
		/// </para>
		/// </remarks>
		public DataRow[] Select(Envelope extent)
		{
			if (GeometryColumnIndex < 0)
				return null;

			RefreshIndex();

			List<DataRow> rows = new List<DataRow>();
			if (m_spatialIndex != null)
			{
				foreach (object fid in m_spatialIndex.Query(extent))
				{
					// Rows.Find needs the Fid primary key; a row removed since indexing returns
					// null and is skipped.
					DataRow row = Rows.Find(fid);
					if (row == null)
						continue;
					Geometry geometry = row[GeometryColumnIndex] as Geometry;
					if (extent.Intersects(geometry))
						rows.Add(row);
				}
			}
			else
			{
				// This scan skips deleted rows, like the indexed path.
				foreach (DataRow row in Rows)
				{
					if (row.RowState == DataRowState.Deleted)
						continue;
					Geometry geometry = row[GeometryColumnIndex] as Geometry;
					if (extent.Intersects(geometry))
						rows.Add(row);
				}
			}
			return rows.ToArray();
		}

		void OnColumnsCollectionChanged(object sender, CollectionChangeEventArgs e)
		{
			if (e.Action == CollectionChangeAction.Remove)
			{
				DataColumn column = e.Element as DataColumn;
				// Removing the Fid column breaks the index lookup but leaves the extent valid.
				if (IsFidColumn(column))
				{
					m_spatialIndex = null;
				}
				if (IsGeometryColumn(column))
				{
					m_spatialIndex = null;
					m_extent = null;
				}
			}
			else if (e.Action == CollectionChangeAction.Refresh)
			{
				m_spatialIndex = null;
				m_extent = null;
			}
		}

		protected bool IsFidColumn(DataColumn column)
		{
			return FidColumnIndex >= 0 && column == Columns[FidColumnIndex];
		}

		protected bool IsSubtypeColumn(DataColumn column)
		{
			return SubtypeColumnIndex >= 0 && column == Columns[SubtypeColumnIndex];
		}

		protected bool IsGlobalIdColumn(DataColumn column)
		{
			return GlobalIdColumnIndex >= 0 && column == Columns[GlobalIdColumnIndex];
		}

		protected bool IsGeometryColumn(DataColumn column)
		{
			return GeometryColumnIndex >= 0 && column == Columns[GeometryColumnIndex];
		}

		public int SaveInFeatureLayer()
		{
			return FeatureLayer.SaveEdits(this);
		}

		public bool AllowNew
		{
			get
			{
				// New rows also need every layer column present in this table.
				return FeatureLayer.AllowNew && ValidateSchema();
			}
		}

		public new FeatureDataRow NewRow()
		{
			return base.NewRow() as FeatureDataRow;
		}

		public FeatureDataRow NewRow(int subtypeCode)
		{
			// Setting SubtypeCode fires the subtype column change, which fills in that subtype's
			// defaults.
			FeatureDataRow row = base.NewRow() as FeatureDataRow;
			row.SubtypeCode = subtypeCode;
			return row;
		}

		/// <summary>
		/// True when every column of the layer exists here by name; extra columns in this table are
		/// allowed.
		/// </summary>
		internal bool ValidateSchema()
		{
			foreach (DataColumn column in FeatureLayer.Columns)
			{
				if (!Columns.Contains(column.ColumnName))
					return false;
			}
			return true;
		}

		/// <summary>
		/// Gets the row at the specifed index.
		/// </summary>
		public new FeatureDataRow this[int index]
		{
			get
			{
				return Rows[index] as FeatureDataRow;
			}
		}
	}
}
