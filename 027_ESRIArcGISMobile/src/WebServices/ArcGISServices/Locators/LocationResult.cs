using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
	/// <summary>
	/// Represents a single location for geocoding.
	/// </summary>
	public class LocationResult
	{
		public LocationResult(){}

		/// <summary>
		/// A well formatted address.
		/// </summary>
		public string Address
		{
			set { ; }
		}

        /// <summary>
        /// A integer(0..100) value, representing the quality of the match (100 is the best match).
        /// </summary>
        public int Score
        {
            set { ; }
        }

		/// <summary>
		/// A Coordinate object, representing the location
		/// </summary>
		public Coordinate Location
		{
			set { ; }
		}
	}
}
