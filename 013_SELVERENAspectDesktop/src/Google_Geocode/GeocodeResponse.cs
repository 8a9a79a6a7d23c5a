/*
 * Maps the XML reply of the geocoding web service onto plain classes for XmlSerializer.
 * DownloadGeocodeResponse escapes the address, fetches the reply with WebClient, reads it through
 * an XmlReader and deserializes it into the GeocodeResponse tree. The classes nest as results,
 * then address components and geometry, then viewport and location corners. Every type uses the
 * empty namespace, matching elements that carry no namespace.
 */
using System;
using System.Collections.Generic;
using System.Net;



using System.IO;
using System.Xml;
using System.Xml.Serialization;


namespace SELVEREN.Aspect.Desktop.Google_Geocode
{
    [XmlRoot(ElementName="GeocodeResponse", Namespace="")]
    public class GeocodeResponse
    {
        /// <summary>
        /// XmlSerializer maps the status text onto the enum member of the same name, and throws
        /// InvalidOperationException while deserializing when no member matches.
        /// </summary>
        [XmlElement(ElementName="status")]
        public GeocodeResponseStatusCode Status;
        /// <summary>
        /// XmlElement on a List reads repeated result elements that sit directly under the root,
        /// with no wrapper element; when none appear, the list may stay null.
        /// </summary>
        [XmlElement(ElementName="result")]
        public List<GeocodeResponseResult> Results;
        
        public static GeocodeResponse DownloadGeocodeResponse(string searchString)
        {


            // Built per call; XmlSerializer caches the generated code for this constructor
            // overload.
            XmlSerializer serializer = new XmlSerializer(typeof(GeocodeResponse));

            using (var client = new WebClient())
            {
                // The address is escaped as URI data, so characters such as & or # stay part of it.
                searchString = Uri.EscapeDataString(searchString);
                // DownloadData blocks until the whole reply arrives and lets a WebException
                // propagate on network or HTTP failure.
                var data = client.DownloadData("http://maps.googleapis.com/maps/api/geocode/xml?address=" + searchString + "&sensor=false");

                var stream = new MemoryStream(data);
                // DTDs are ignored and no resolver is set, so external entities are not fetched
                // while parsing.
                var reader = XmlReader.Create(stream, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore, XmlResolver = null });
                var response = (GeocodeResponse)serializer.Deserialize(reader);

                return response;
            }

        }
    }

    [XmlType(Namespace="")]
    public class GeocodeResponseResult
    {
        [XmlElement(ElementName="type")]
        public List<string> Types;
        [XmlElement(ElementName="formatted_address")]
        public string FormattedAddress;
        [XmlElement(ElementName="address_component")]
        public List<GeocodeResponseAddressComponent> AddressComponents;
        [XmlElement(ElementName="geometry")]
        public GeocodeResponseResultGeometry Geometry;
    }

    [XmlType(Namespace="")]
    public class GeocodeResponseAddressComponent
    {
        [XmlElement(ElementName="long_name")]
        public string LongName;
        [XmlElement(ElementName="short_name")]
        public string ShortName;
        [XmlElement(ElementName="type")]
        public List<string> Types;

    }

    [XmlType(Namespace="")]
    public class GeocodeResponseResultGeometry
    {
        [XmlElement(ElementName="location")]
        public Location Location;
        [XmlElement(ElementName="location_type")]
        public GeocodeResponseResultGeometryLocationType LocationType;
        [XmlElement(ElementName="viewport")]
        public GeocodeResponseResultGeometryViewport Viewport;
    }

    [XmlType(Namespace="")]
    public class GeocodeResponseResultGeometryViewport
    {
        [XmlElement(ElementName="southwest")]
        public Location Southwest;
        [XmlElement(ElementName="northeast")]
        public Location Northeast;
    }

    [XmlType(Namespace="")]
    public class Location
    {
        /// <summary>
        /// Coordinates keep the reply's text form; callers parse them into numbers themselves.
        /// </summary>
        [XmlElement(ElementName = "lat")]public string Lat;
        [XmlElement(ElementName = "lng")]public string Lng;
    }
}
