using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
    /// <summary>
    /// The <see cref="GeographicCoordinateSystem"/> defines a coordinate system in terms of latitude/longitudes.
    /// </summary>
    public class GeographicCoordinateSystem : SpatialReference
    {
        /// <summary>
        /// Internal, so instances are created from a PE coordinate system inside this library; all
        /// behaviour comes from the base class.
        /// </summary>
        internal GeographicCoordinateSystem(PeCoordsys coordsys)
            : base(coordsys)
        {
        }
    }
}
