namespace SELVEREN.Aspect.Desktop.Google_Geocode
{
	public enum GeocodeResponseResultGeometryLocationType
	{
		/// <summary>
		/// The result is a precise geocode.
		/// </summary>
		ROOFTOP,
		//The result is an interpolated estimate of two surveyed points.
		RANGE_INTERPOLATED,
		//The result is the geometric center of all the features; for example, the box defining a road, or the boundaries of a region.
		GEOMETRIC_CENTER,
		//The result is an approximation.
		APPROXIMATE,
	}
}
