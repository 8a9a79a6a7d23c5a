namespace SELVEREN.Aspect.Features.Catalog
{
    using System;
    using System.Data;

    using ESRI.ArcGIS.Mobile.Geometries;

    using SELVEREN.Aspect.DataStorage;

    /// <summary>
    /// Class for creating and wraping data for a <see cref="CatalogFeatureType"/>
    /// </summary>
    public class CatalogFeatureValues
    {
        #region Fields

        private ICatalogStorage _storage;
        private readonly string _catalogPartTypeName;
        private DataTable _dataTable;

        #endregion

        /// <summary>
        /// Creates a new instance of the <see cref="CatalogFeatureValues"/> class
        /// </summary>
        /// <remarks>
        /// Needed for serializer support.
        /// </remarks>
        public CatalogFeatureValues()
        {
        }

        /// <summary>
        /// Creates a new instance of the <see cref="CatalogFeatureValues"/> class
        /// </summary>
        /// <param name="storage">The <see cref="ICatalogStorage"/> to get data from. </param>
        /// <param name="catalogPartTypeName">The <see cref="CatalogFeatureType"/> name to get attributes and values from.</param>
        public CatalogFeatureValues(ICatalogStorage storage, string catalogPartTypeName)
        {
            _storage = storage;
            _catalogPartTypeName = catalogPartTypeName;
        }

        /// <summary>
        /// Returns a <see cref="DataView"/> of the attribues and values of the <see cref="CatalogFeatureType"/> instance.
        /// </summary>
        public DataView GetDataView
        {
            get
            {
                // The table is rebuilt only when it is missing or has no rows. A table that is
                // already filled is returned as it is and does not show later changes in storage.
                if (_dataTable == null || _dataTable.Rows.Count == 0)
                {
                    FillDataTable();
                }
                return _dataTable.DefaultView;
            }
        }

        /// <summary>
        /// Returns null until GetDataView has filled the table at least once.
        /// </summary>
        public DataTable GetDataTable
        {
            get { return _dataTable; }
        }


        #region Pivot Utility functionality

        private void FillDataTable()
        {
            if (_storage == null)
            {
                // Only the parameterless serializer constructor leaves the storage null, so a view
                // is never available from an instance made that way.
                throw new NullReferenceException("No part catalog specified.");
            }

            FillDataTableRealData();
        }

        private void FillDataTableRealData()
        {
            if (_dataTable == null)
            {
                _dataTable = new DataTable("PartValues");
            }
            else
            {
                // Clear removes the rows and the columns are cleared as well, so a refill on an
                // existing table can add the same category columns again.
                _dataTable.Clear();
                _dataTable.Columns.Clear();
            }

            var categoryAttributes = _storage.GetCategories(_catalogPartTypeName);

            // add columns.
            foreach (var attr in categoryAttributes)
            {
                // Each category name becomes a string column, so a part's values are pivoted into
                // one row.
                _dataTable.Columns.Add(attr.CatalogAttributeKey.CategoryName);
            }

            _dataTable.Columns.Add(@"PartId", typeof(int));
            _dataTable.Columns.Add(@"PartClientId");

            var partIds = _storage.GetListOfParts(_catalogPartTypeName);

            // With no parts, the table still has all its columns and no rows. Every later
            // GetDataView call then tries to fill it again.
            if (partIds.Count <= 0)
            {
                return;
            }

            foreach (var id in partIds)
            {
                var values = _storage.GetCategoryValues(id);
                var dr = _dataTable.NewRow();
                dr["PartId"] = id.Id;
                dr["PartClientId"] = id.ClientId.ToString();
                foreach (var val in values)
                {
                    // A value whose category is not among the columns added above makes the
                    // indexer throw.
                    dr[val.CatalogAttributeKey.CategoryName] = val.Value;
                }
                _dataTable.Rows.Add(dr);
            }
        }


        #endregion
    }
}
