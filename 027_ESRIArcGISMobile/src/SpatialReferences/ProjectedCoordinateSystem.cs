using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
	/// <summary>
	/// A spatial reference whose coordinates are projected onto a plane.
	/// </summary>
	public class ProjectedCoordinateSystem : SpatialReference
	{
        internal ProjectedCoordinateSystem(PeCoordsys coordsys)
            : base(coordsys)
        {
        }
    }
}
