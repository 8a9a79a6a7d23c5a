namespace ESRI.ArcGIS.Mobile.SpatialReferences
{
	/// <summary>
	/// Represents a projected spatial reference.
	/// </summary>
	public class ProjectedCoordinateSystem : SpatialReference
	{
        public ProjectedCoordinateSystem() : base() { }
    }
}
