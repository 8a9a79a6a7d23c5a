namespace SELVEREN.Aspect.Features
{
    using System;

    using ESRI.ArcGIS.Mobile.Geometries;

    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features.Catalog;

    /// <summary>
    /// Event args object used in the <see cref="CatalogFeatureType.FeatureTypeChanged"/> event
    /// of <see cref="CatalogFeatureType"/> objects.
    /// </summary>
    public class FeatureTypeChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public FeatureTypeChangedEventArgs(string currentPartTypeName, string oldPartTypeName, Guid partTypeCatalogId, GeometryType geometryType, DataChangeType dataChangeType)
        {
            // The old and current names both describe the same feature type, identified by its
            // catalog id. When the type was renamed, the two names differ.
            CurrentPartTypeName = currentPartTypeName;
            OldPartTypeName = oldPartTypeName;
            GeometryType = geometryType;
            DataChangeType = dataChangeType;
            PartTypeCatalogId = partTypeCatalogId;
        }


        /// <summary>
        /// The current name of the <see cref="CatalogFeatureType"/>.
        /// </summary>
        public string CurrentPartTypeName { get; private set; }
        public DataChangeType DataChangeType { get; private set; }
        /// <summary>
        /// No constructor ever sets Extent, so it is always null.
        /// </summary>
        public Envelope Extent { get; private set; }
        public GeometryType GeometryType { get; private set; }
        public string OldPartTypeName { get; private set; }
        public Guid PartTypeCatalogId { get; private set; }
    }
}
