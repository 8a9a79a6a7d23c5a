/*
 * The three basemap imagery choices: world imagery, topography and street.
 */
namespace SELVEREN.Aspect.Desktop.ArcGIS
{
	public enum BasemapImagery
	{
		WorldImagery,
		Topography,
		Street,
	}
}
