namespace SELVEREN.Aspect.Desktop.Google_Geocode
{
	public enum GeocodeResponseAddressComponentType
	{
		//Indicates a precise street address.
		street_address,
		//Indicates a named route (such as "US 101").
		route,
		//Indicates a major intersection, usually of two major roads.
		intersection,
		//Indicates a political entity. Usually, this type indicates a polygon of some civil administration.
		political,
		//Indicates the national political entity, and is typically the highest order type returned by the Geocoder.
		country,
		//Indicates a first-order civil entity below the country level. Within the United States, these administrative levels are states. 
		//Not all nations exhibit these administrative levels.
		administrative_area_level_1,
		//Indicates a second-order civil entity below the country level. Within the United States, these administrative levels are counties. 
		//Not all nations exhibit these administrative levels.
		administrative_area_level_2,
		//Indicates a third-order civil entity below the country level. This type indicates a minor civil division. 
		//Not all nations exhibit these administrative levels.
		administrative_area_level_3,
		/// <summary>
		/// Indicates a commonly used alternative name for an entity.
		/// </summary>
		colloquial_area,
		//Indicates an incorporated city or town political entity.
		locality,
		//Indicates an first-order civil entity below a locality. For some locations may receive one of the additional types: sublocality_level_1 to sublocality_level_5. 
		//Each sublocality level is a civil entity. Larger numbers indicate a smaller geographic area.
		sublocality,
		//Indicates a named neighborhood
		neighborhood,
		//Indicates a named location, usually a building or collection of buildings with a common name
		premise,
		//Indicates a first-order entity below a named location, usually a singular building within a collection of buildings with a common name
		subpremise,
		//Indicates a postal code as used to address postal mail within the country.
		postal_code,
		//Indicates a prominent natural feature.
		natural_feature,
		//Indicates an airport.
		airport,
		//Indicates a named park.
		park,
		//Indicates a named point of interest. Typically, these "POI"s are prominent local entities that don't easily fit in another category such as "Empire State Building" or "Statue of Liberty."	
		point_of_interest,
	}
}
