namespace SELVEREN.Aspect.Features {
    using System;
    using ESRI.ArcGIS.Mobile.Geometries;
    using SELVEREN.Aspect.DataStorage;

    /// <summary>
    /// Represents a change to feature type.
    /// </summary>
    public class FeatureTypeChangedEventArgs : EventArgs {
        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureTypeChangedEventArgs"/> class.
        /// </summary>
        /// <param name="currentPartTypeName">
        /// Name of the current part type.
        /// </param>
        /// <param name="oldPartTypeName">
        /// Name of the old part type.
        /// </param>
        /// <param name="partTypeCatalogId">
        /// The part type catalog id.
        /// </param>
        /// <param name="geometryType">
        /// Type of the geometry.
        /// </param>
        /// <param name="dataChangeType">
        /// Type of the data change.
        /// </param>
        public FeatureTypeChangedEventArgs(string currentPartTypeName, string oldPartTypeName, Guid partTypeCatalogId, GeometryType geometryType, DataChangeType dataChangeType) {
            // Holds both the current and old type names so handlers can match a renamed type.
            CurrentPartTypeName = currentPartTypeName;
            OldPartTypeName = oldPartTypeName;
            GeometryType = geometryType;
            DataChangeType = dataChangeType;
            // The catalog id is kept alongside the names so a type can be identified even after a
            // rename.
            PartTypeCatalogId = partTypeCatalogId;
        }

        /// <summary>
        /// Gets the name of the current part type.
        /// </summary>
        /// <value>
        /// The name of the current part type.
        /// </value>
        public string CurrentPartTypeName { get; private set; }

        /// <summary>
        /// Gets the type of the data change.
        /// </summary>
        /// <value>
        /// The type of the data change.
        /// </value>
        public DataChangeType DataChangeType { get; private set; }

        /// <summary>
        /// Extent has no setter call in this class, so it is always null when built through this
        /// constructor.
        /// </summary>
        public Envelope Extent { get; private set; }

        /// <summary>
        /// Gets the type of the geometry.
        /// </summary>
        /// <value>
        /// The type of the geometry.
        /// </value>
        public GeometryType GeometryType { get; private set; }

        /// <summary>
        /// Gets the name of the old part type.
        /// </summary>
        /// <value>
        /// The name of the old part type.
        /// </value>
        public string OldPartTypeName { get; private set; }

        /// <summary>
        /// Gets the part type catalog id.
        /// </summary>
        /// <value>
        /// The part type catalog id.
        /// </value>
        public Guid PartTypeCatalogId { get; private set; }
    }
}
