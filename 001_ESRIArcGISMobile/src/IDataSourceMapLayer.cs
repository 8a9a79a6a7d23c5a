using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents an interface that associates a layer with a DataSource object that provides it.
    /// </summary>
    public interface IDataSourceMapLayer
    {
        /// <summary>
        /// Gets the layer associated with the current object.
        /// </summary>
        Layer Layer { get; }
    }
}
