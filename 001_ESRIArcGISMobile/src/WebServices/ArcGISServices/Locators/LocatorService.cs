/*
 * Calls two configured web endpoints over HTTP GET: one turns an address into candidate locations,
 * the other turns a coordinate into an address. Each method builds a query string onto its URL,
 * sends a request with a 60-second timeout, reads the whole JSON body and deserializes it. The
 * response is closed in a finally block, even if reading or parsing throws.
 */
using System.IO;
using System.Net;
using System.Globalization;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.JsonSerializer;

namespace ESRI.ArcGIS.Mobile.WebServices.ArcGISServices.Locators
{
  public class LocatorService
  {
    private string _geoCodeServiceUrl;
    private string _reverseGeoCodeServiceUrl;

    public LocatorService(string geoCodeServiceurl, string reverseGeocodeServiceUrl)
    {
      GeoCodeServiceUrl = geoCodeServiceurl;
      ReverseGeoCodeServiceUrl = reverseGeocodeServiceUrl;
    }

    public string GeoCodeServiceUrl
    {
      get { return _geoCodeServiceUrl; }
      set { _geoCodeServiceUrl = value; }
    }

    public string ReverseGeoCodeServiceUrl
    {
      get { return _reverseGeoCodeServiceUrl; }
      set { _reverseGeoCodeServiceUrl = value; }
    }

    /// <summary>
    /// Errors from GetResponse and from deserializing propagate to the caller. It returns null when
    /// deserializing gives null.
    /// </summary>
    public IList<LocationResult> FindLocations(AddressLocation address)
    {
      CandidatesCollection result = null;

      var se = new JavaScriptSerializer();

      // The address fields are URL encoded before going into the query string, so a field
      // holding '&', '#' or a space stays a single value.
      HttpWebRequest req =
        (HttpWebRequest)
        WebRequest.Create(GeoCodeServiceUrl +
                          string.Format("?Address={0}&City={1}&State={2}&Zip={3}&Zip4={4}&Country={5}&outFields=&f=json",
                                        EncodeQueryValue(address.Address), EncodeQueryValue(address.City), EncodeQueryValue(address.State),
                                        EncodeQueryValue(address.Zip), EncodeQueryValue(address.Zip4), EncodeQueryValue(address.Country)));
      // Timeout is in milliseconds, so 60000 means 60 seconds.
      req.Timeout = 60000;
      var response = req.GetResponse();

      try
      {
        using (StreamReader reader = new StreamReader(response.GetResponseStream()))
        {
          result = se.Deserialize<CandidatesCollection>(reader.ReadToEnd());
        }
      }
      finally
      {
        // Closing here releases the connection even when ReadToEnd or Deserialize throws.
        response.Close();
      }

      if (result != null)
        return result.Candidates;

      return null;
    }

    /// <summary>
    /// A null field becomes an empty value. Anything else is turned into a string and
    /// percent-escaped.
    /// </summary>
    private static string EncodeQueryValue(object value)
    {
      return value == null ? string.Empty : System.Uri.EscapeDataString(value.ToString());
    }

    /// <summary>
    /// The coordinate is sent as x,y in the order X then Y. searchDistance is passed through
    /// unchanged.
    /// </summary>
    public AddressResult FindAddress(Coordinate coordinate, int searchDistance)
    {
      AddressResult addressResult = null;

      var se = new JavaScriptSerializer();

      HttpWebRequest req =
        (HttpWebRequest)
        WebRequest.Create(_reverseGeoCodeServiceUrl +
                          string.Format(CultureInfo.InvariantCulture, "?location={0},{1}&distance={2}&f=json",
                            coordinate.X, coordinate.Y, searchDistance));
      req.Timeout = 60000;
      var response = req.GetResponse();
      try
      {
        using (StreamReader reader = new StreamReader(response.GetResponseStream()))
        {
          addressResult = se.Deserialize<AddressResult>(reader.ReadToEnd());
        }
      }
      finally
      {
        response.Close();
      }
      return addressResult;
    }
  }
}
