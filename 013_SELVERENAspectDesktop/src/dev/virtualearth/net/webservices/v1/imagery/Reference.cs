#pragma warning disable 1591

namespace dev.virtualearth.net.webservices.v1.imagery {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="MapUriOptions", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class MapUriOptions : object, System.Runtime.Serialization.IExtensibleDataObject {

        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private string[] DisplayLayersField;

        private dev.virtualearth.net.webservices.v1.common.SizeOfint ImageSizeField;

        private dev.virtualearth.net.webservices.v1.common.ImageType ImageTypeField;

        private bool PreventIconCollisionField;

        private dev.virtualearth.net.webservices.v1.common.MapStyle StyleField;

        private dev.virtualearth.net.webservices.v1.common.UriScheme UriSchemeField;

        private System.Nullable<int> ZoomLevelField;

        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string[] DisplayLayers {
            get {
                return this.DisplayLayersField;
            }
            set {
                this.DisplayLayersField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.SizeOfint ImageSize {
            get {
                return this.ImageSizeField;
            }
            set {
                this.ImageSizeField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.ImageType ImageType {
            get {
                return this.ImageTypeField;
            }
            set {
                this.ImageTypeField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool PreventIconCollision {
            get {
                return this.PreventIconCollisionField;
            }
            set {
                this.PreventIconCollisionField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.MapStyle Style {
            get {
                return this.StyleField;
            }
            set {
                this.StyleField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.UriScheme UriScheme {
            get {
                return this.UriSchemeField;
            }
            set {
                this.UriSchemeField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ZoomLevel {
            get {
                return this.ZoomLevelField;
            }
            set {
                this.ZoomLevelField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="MapUriResponse", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class MapUriResponse : dev.virtualearth.net.webservices.v1.common.ResponseBase {

        private string UriField;

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Uri {
            get {
                return this.UriField;
            }
            set {
                this.UriField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ImageryMetadataResponse", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class ImageryMetadataResponse : dev.virtualearth.net.webservices.v1.common.ResponseBase {

        private ImageryMetadataResult[] ResultsField;

        [System.Runtime.Serialization.DataMemberAttribute()]
        public ImageryMetadataResult[] Results {
            get {
                return this.ResultsField;
            }
            set {
                this.ResultsField = value;
            }
        }
    }

    [System.Runtime.Serialization.KnownTypeAttribute(typeof(dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataBirdseyeResult))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ImageryMetadataResult", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class ImageryMetadataResult : object, System.Runtime.Serialization.IExtensibleDataObject {

        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private dev.virtualearth.net.webservices.v1.common.SizeOfint ImageSizeField;

        private string ImageUriField;

        private string[] ImageUriSubdomainsField;

        private ImageryProvider[] ImageryProvidersField;

        private dev.virtualearth.net.webservices.v1.common.RangeOfdateTime VintageField;

        private dev.virtualearth.net.webservices.v1.common.RangeOfint ZoomRangeField;

        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.SizeOfint ImageSize {
            get {
                return this.ImageSizeField;
            }
            set {
                this.ImageSizeField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ImageUri {
            get {
                return this.ImageUriField;
            }
            set {
                this.ImageUriField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string[] ImageUriSubdomains {
            get {
                return this.ImageUriSubdomainsField;
            }
            set {
                this.ImageUriSubdomainsField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public ImageryProvider[] ImageryProviders {
            get {
                return this.ImageryProvidersField;
            }
            set {
                this.ImageryProvidersField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.RangeOfdateTime Vintage {
            get {
                return this.VintageField;
            }
            set {
                this.VintageField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.RangeOfint ZoomRange {
            get {
                return this.ZoomRangeField;
            }
            set {
                this.ZoomRangeField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ImageryMetadataBirdseyeResult", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class ImageryMetadataBirdseyeResult : ImageryMetadataResult {

        private dev.virtualearth.net.webservices.v1.common.Heading HeadingField;

        private int TilesXField;

        private int TilesYField;

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.Heading Heading {
            get {
                return this.HeadingField;
            }
            set {
                this.HeadingField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public int TilesX {
            get {
                return this.TilesXField;
            }
            set {
                this.TilesXField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public int TilesY {
            get {
                return this.TilesYField;
            }
            set {
                this.TilesYField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="ImageryProvider", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class ImageryProvider : object, System.Runtime.Serialization.IExtensibleDataObject {

        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private string AttributionField;

        private CoverageArea[] CoverageAreasField;

        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Attribution {
            get {
                return this.AttributionField;
            }
            set {
                this.AttributionField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public CoverageArea[] CoverageAreas {
            get {
                return this.CoverageAreasField;
            }
            set {
                this.CoverageAreasField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="CoverageArea", Namespace="http://dev.virtualearth.net/webservices/v1/imagery")]
    public class CoverageArea : object, System.Runtime.Serialization.IExtensibleDataObject {

        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private dev.virtualearth.net.webservices.v1.common.Rectangle BoundingRectangleField;

        private dev.virtualearth.net.webservices.v1.common.RangeOfint ZoomRangeField;

        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.Rectangle BoundingRectangle {
            get {
                return this.BoundingRectangleField;
            }
            set {
                this.BoundingRectangleField = value;
            }
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.RangeOfint ZoomRange {
            get {
                return this.ZoomRangeField;
            }
            set {
                this.ZoomRangeField = value;
            }
        }
    }
}

namespace dev.virtualearth.net.webservices.v1.search {

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.DataContractAttribute(Name="SearchPoint", Namespace="http://dev.virtualearth.net/webservices/v1/search")]
    public class SearchPoint : dev.virtualearth.net.webservices.v1.common.ShapeBase {

        private dev.virtualearth.net.webservices.v1.common.Location PointField;

        [System.Runtime.Serialization.DataMemberAttribute()]
        public dev.virtualearth.net.webservices.v1.common.Location Point {
            get {
                return this.PointField;
            }
            set {
                this.PointField = value;
            }
        }
    }
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
[System.Diagnostics.DebuggerStepThroughAttribute()]
public class ImageryServiceClient : System.ServiceModel.ClientBase<IImageryService>, IImageryService {
    
    public ImageryServiceClient() {
    }
    
    public ImageryServiceClient(string endpointConfigurationName) : 
            base(endpointConfigurationName) {
    }

    public ImageryServiceClient(string endpointConfigurationName, string remoteAddress) : 
            base(endpointConfigurationName, remoteAddress) {
    }

    public ImageryServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
            base(endpointConfigurationName, remoteAddress) {
    }

    public ImageryServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
            base(binding, remoteAddress) {
    }
    
    public dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataResponse GetImageryMetadata(dev.virtualearth.net.webservices.v1.imagery.ImageryMetadataRequest request) {
        return base.Channel.GetImageryMetadata(request);
    }

    public dev.virtualearth.net.webservices.v1.imagery.MapUriResponse GetMapUri(dev.virtualearth.net.webservices.v1.imagery.MapUriRequest request) {
        return base.Channel.GetMapUri(request);
    }
}
#pragma warning restore 1591
