namespace SELVEREN.Aspect.Features.Catalog {
    using System;
    using System.Collections.Generic;
    using System.Data;
    using SELVEREN.Aspect.DataStorage;

    /// <summary>
    /// A helper class for accessing features types from a Catalog
    /// </summary>
    public class CatalogFeatureValues {
        #region Fields

        private ICatalogStorage _storage;
        private readonly string _catalogPartTypeName;
        private DataTable _dataTable;

        #endregion

        #region Construction

        /// <summary>
        /// Initializes a new instance of the <see cref="CatalogFeatureValues" /> class.
        /// </summary>
        public CatalogFeatureValues() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="CatalogFeatureValues"/> class.
        /// </summary>
        /// <param name="storage">The storage object for retrieving parts and tags.</param>
        /// <param name="catalogPartTypeName">The Catalog's Feature Type.</param>
        public CatalogFeatureValues(ICatalogStorage storage, string catalogPartTypeName) {
            _storage = storage;
            _catalogPartTypeName = catalogPartTypeName;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets a DataView for binding lookup data to a list, etc.
        /// </summary>
        public DataView GetDataView {
            get {
                // An empty table is treated as not loaded, so a catalog type with no parts is
                // queried again on every access.
                if (_dataTable == null || _dataTable.Rows.Count == 0) {
                    FillDataTable();
                }
                return _dataTable.DefaultView;
            }
        }

        /// <summary>
        /// Gets the DataTable holding the lookup data.
        /// </summary>
        public DataTable GetDataTable {
            // Returns null until GetDataView has been read once.
            get { return _dataTable; }
        }
        #endregion

        #region Methods

        private void FillDataTable() {
            if (_storage == null) {
                throw new NullReferenceException("No part catalog specified.");
            }

            FillDataTableRealData();
        }

        private void FillDataTableRealData() {
            if (_dataTable == null) {
                _dataTable = new DataTable("PartValues");
            }
            else {
                // Rows and columns are both cleared because the catalog categories may differ
                // between fills.
                _dataTable.Clear();
                _dataTable.Columns.Clear();
            }

            IList<CatalogAttribute> catalogAttributes = _storage.GetCategories(_catalogPartTypeName);

            // Build the columns
            foreach (CatalogAttribute categoryInfo in catalogAttributes) {
                // One column per category name; duplicate names would make Add throw.
                _dataTable.Columns.Add(categoryInfo.CatalogAttributeKey.CategoryName);
            }

            _dataTable.Columns.Add("PartId", typeof(Int32));
            _dataTable.Columns.Add("PartClientId");

            // Pack the rows with data
            IList<Key> parts = _storage.GetListOfParts(_catalogPartTypeName);
            if (parts.Count > 0) {
                foreach (Key part in parts) {
                    IList<CatalogAttributeValue> values = _storage.GetCategoryValues(part);
                    DataRow partRow = _dataTable.NewRow();

                    // Set key values
                    partRow["PartId"] = part.Id;
                    // The client id is stored as text because the column was added without a type.
                    partRow["PartClientId"] = part.ClientId.ToString();

                    // Set the rest of the column values
                    foreach (CatalogAttributeValue catalogAttributeValue in values) {
                        // Values are assigned by category name, so a value whose category was not
                        // returned by GetCategories throws.
                        partRow[catalogAttributeValue.CatalogAttributeKey.CategoryName] = catalogAttributeValue.Value;
                    }

                    _dataTable.Rows.Add(partRow);
                }
            }
        }
        #endregion
    }
}
