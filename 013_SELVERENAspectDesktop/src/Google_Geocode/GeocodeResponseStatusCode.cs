/*
 * Status codes of a geocode response, from OK to INVALID_REQUEST.
 */
namespace SELVEREN.Aspect.Desktop.Google_Geocode
{
	public enum GeocodeResponseStatusCode
	{
		OK,
		ZERO_RESULTS,
		OVER_QUERY_LIMIT,
		REQUEST_DENIED,
		INVALID_REQUEST,
	}
}
