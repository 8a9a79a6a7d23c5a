// The parts of the Bing imagery service reference that Reference.cs in ../imagery names but does
// not hold: the service contract, the two requests and the shared data contracts of the service's
// "common" namespace, with the members the tile cache proxy reads and sets. The contract names
// its responses, which live in this assembly, so these parts are compiled here too.
#pragma warning disable 1591

namespace dev.virtualearth.net.webservices.v1.common {
    using System.Runtime.Serialization;

    /// <summary>
    /// Sent with every request through RequestBase.Credentials. Like each data contract here, its
    /// Name and Namespace must equal the service's XML names, or DataContractSerializer cannot
    /// match the elements.
    /// </summary>
    [DataContract(Name="Credentials", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class Credentials : IExtensibleDataObject {
        /// <summary>
        /// DataContractSerializer keeps elements it has no member for in here, so data the service
        /// adds comes back unchanged when the object is sent again. Each class in this file has or
        /// inherits this property.
        /// </summary>
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public string ApplicationId { get; set; }

        [DataMember]
        public string Token { get; set; }
    }

    /// <summary>
    /// KnownType lets a value declared as RequestBase carry either imagery request. Without it, the
    /// serializer rejects a derived type it was not told about.
    /// </summary>
    [KnownType(typeof(dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataRequest))]
    [KnownType(typeof(dev.virtualearth.net.webservices.v1.imagery.MapUriRequest))]
    [DataContract(Name="RequestBase", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class RequestBase : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        /// <summary>
        /// With no Order set, DataContractSerializer writes base-class members first and each
        /// class's own members alphabetically. So Credentials precedes Culture, and an
        /// ImageryMetadataRequest is written as Credentials, Culture, Options, Style.
        /// </summary>
        [DataMember]
        public Credentials Credentials { get; set; }

        [DataMember]
        public string Culture { get; set; }
    }

    /// <summary>
    /// Does for the two responses of this contract's operations what the KnownType list on
    /// RequestBase does for the requests.
    /// </summary>
    [KnownType(typeof(dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataResponse))]
    [KnownType(typeof(dev.virtualearth.net.webservices.v1.imagery.MapUriResponse))]
    [DataContract(Name="ResponseBase", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class ResponseBase : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public string BrandLogoUri { get; set; }
    }

    /// <summary>
    /// The type names ending in Ofint and OfdateTime are the names the service uses and must stay
    /// as written.
    /// </summary>
    [DataContract(Name="SizeOfint", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class SizeOfint : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int Height { get; set; }

        [DataMember]
        public int Width { get; set; }
    }

    [DataContract(Name="RangeOfint", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class RangeOfint : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int From { get; set; }

        [DataMember]
        public int To { get; set; }
    }

    [DataContract(Name="RangeOfdateTime", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class RangeOfdateTime : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public System.DateTime From { get; set; }

        [DataMember]
        public System.DateTime To { get; set; }
    }

    [DataContract(Name="Heading", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class Heading : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public double Orientation { get; set; }
    }

    [DataContract(Name="Location", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class Location : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public double Latitude { get; set; }

        [DataMember]
        public double Longitude { get; set; }
    }

    /// <summary>
    /// Rectangle and SearchPoint are the shapes a ShapeBase member may carry. The serializer marks
    /// which one is present with a type attribute on the element.
    /// </summary>
    [KnownType(typeof(Rectangle))]
    [KnownType(typeof(dev.virtualearth.net.webservices.v1.search.SearchPoint))]
    [DataContract(Name="ShapeBase", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class ShapeBase : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }
    }

    /// <summary>
    /// A box given by two corner Locations, Northeast and Southwest.
    /// </summary>
    [DataContract(Name="Rectangle", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public class Rectangle : ShapeBase {
        [DataMember]
        public Location Northeast { get; set; }

        [DataMember]
        public Location Southwest { get; set; }
    }

    /// <summary>
    /// EnumMember makes each value travel as its name, not its number. Renaming a value here or in
    /// MapStyle and UriScheme breaks the exchange, while reordering does not.
    /// </summary>
    [DataContract(Name="ImageType", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public enum ImageType {
        [EnumMember] Default,
        [EnumMember] Png,
        [EnumMember] Jpeg,
        [EnumMember] Gif,
    }

    /// <summary>
    /// Chosen for each metadata request through ImageryMetadataRequest.Style; Road is the value
    /// when Style is not set.
    /// </summary>
    [DataContract(Name="MapStyle", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public enum MapStyle {
        [EnumMember] Road,
        [EnumMember] Aerial,
        [EnumMember] AerialWithLabels,
    }

    [DataContract(Name="UriScheme", Namespace="http://dev.virtualearth.net/webservices/v1/common")]
    public enum UriScheme {
        [EnumMember] Http,
        [EnumMember] Https,
    }
}

namespace dev.virtualearth.net.webservices.v1.imagery {
    using System.Runtime.Serialization;

    /// <summary>
    /// An unset UriScheme is Http, its first value, since an enum field starts at zero.
    /// </summary>
    [DataContract(Name="ImageryMetadataOptions", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class ImageryMetadataOptions : IExtensibleDataObject {
        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public bool ReturnImageryProviders { get; set; }

        [DataMember]
        public dev.virtualearth.net.webservices.v1.common.UriScheme UriScheme { get; set; }
    }

    /// <summary>
    /// Declares only its own members; the inherited Credentials and Culture are written before
    /// them.
    /// </summary>
    [DataContract(Name="ImageryMetadataRequest", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class ImageryMetadataRequest : dev.virtualearth.net.webservices.v1.common.RequestBase {
        [DataMember]
        public ImageryMetadataOptions Options { get; set; }

        [DataMember]
        public dev.virtualearth.net.webservices.v1.common.MapStyle Style { get; set; }
    }

    [DataContract(Name="MapUriRequest", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class MapUriRequest : dev.virtualearth.net.webservices.v1.common.RequestBase {
        [DataMember]
        public MapUriOptions Options { get; set; }
    }
}

/// <summary>
/// A client endpoint's contract setting must use the ConfigurationName to pick this contract from
/// configuration.
/// </summary>
[System.ServiceModel.ServiceContractAttribute(Namespace="http://dev.virtualearth.net/webservices/v1/imagery/contracts", ConfigurationName="IImageryService")]
public interface IImageryService {
    /// <summary>
    /// The Action and ReplyAction strings are the SOAP action headers the service dispatches on, so
    /// each must match the service's exactly. The same holds for GetMapUri.
    /// </summary>
    [System.ServiceModel.OperationContractAttribute(Action="http://dev.virtualearth.net/webservices/v1/imagery/contracts/IImageryService/GetImageryMetadata", ReplyAction="http://dev.virtualearth.net/webservices/v1/imagery/contracts/IImageryService/GetImageryMetadataResponse")]
    dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataResponse GetImageryMetadata(dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataRequest request);

    [System.ServiceModel.OperationContractAttribute(Action="http://dev.virtualearth.net/webservices/v1/imagery/contracts/IImageryService/GetMapUri", ReplyAction="http://dev.virtualearth.net/webservices/v1/imagery/contracts/IImageryService/GetMapUriResponse")]
    dev.virtualearth.net.webservices.v1.imagery.MapUriResponse GetMapUri(dev.virtualearth.net.webservices.v1.imagery.MapUriRequest request);
}
#pragma warning restore 1591
