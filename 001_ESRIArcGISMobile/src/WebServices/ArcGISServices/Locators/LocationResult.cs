using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
  /// <summary>
  /// Represents a found geocode location.
  /// </summary>
  public class LocationResult
  {
    /// <summary>
    /// The corrected address that corresponds to the geocode hit.
    /// </summary>
    public string Address { get; internal set; }

    /// <summary>
    /// An indication of the degree to which of the returned addresses matches the address passed 
    /// to the locator based on the matching algorithms defined in the .ATC file. Values for score 
    /// range from 0 (complete match) to 100 (no match). 
    /// For composite locators with alternate locators, the lowest (best) score among all the addresses is returned. 
    /// For example, you might have an address that passes through the locator matching algorithms 
    /// for the street locator with a score of 25, but had an excellent match (score=10) when passed through the postal locator.
    /// ESRI recommends that the geocode process be driven by your business rules, which you should define prior to doing any geocoding.
    /// You should list and rank the geocoding algorithms applicable to your geocoding locator, perhaps determined by performing 
    /// some matching tests using the Matching Rules tool.
    /// </summary>
    public int Score { get; internal set; }

    /// <summary>
    /// The location of the address candidate.
    /// </summary>
    public Coordinate Location { get; internal set; } 
  }
}
