using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
	/// <summary>
	/// Represents a single location. Locations can either be addresses or intersections, represented by a label and a coordinate.
	/// </summary>
	public class Location
	{
	    public Location(){}

		public string Label
		{
            set { ;}
		}

		public Coordinate Coordinate
        {
            set { ;}
		}

		public LocationType LocationType
		{
            set { ;}
		}
	}
}
