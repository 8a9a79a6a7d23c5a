namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
	/// <summary>
	/// Enumerates the types of super-geometry edits
	/// </summary>
	public enum GeometryEditType
	{
		SpatialFeature,
		AttachedGeometry,
	}
}
