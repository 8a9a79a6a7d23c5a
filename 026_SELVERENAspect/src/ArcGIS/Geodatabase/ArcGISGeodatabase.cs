namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class GeometricNetworkMembership : ControllerMembership {
        
        private string ancillaryRoleFieldNameField;
        
        private string enabledFieldNameField;
        
        private string geometricNetworkNameField;
        
        private esriNetworkClassAncillaryRole networkClassAncillaryRoleField;

        private bool networkClassAncillaryRoleFieldSpecified;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public string AncillaryRoleFieldName {
            get {
                return this.ancillaryRoleFieldNameField;
            }
            set {
                this.ancillaryRoleFieldNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public string EnabledFieldName {
            get {
                return this.enabledFieldNameField;
            }
            set {
                this.enabledFieldNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string GeometricNetworkName {
            get {
                return this.geometricNetworkNameField;
            }
            set {
                this.geometricNetworkNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public esriNetworkClassAncillaryRole NetworkClassAncillaryRole {
            get {
                return this.networkClassAncillaryRoleField;
            }
            set {
                this.networkClassAncillaryRoleField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool NetworkClassAncillaryRoleSpecified {
            get {
                return this.networkClassAncillaryRoleFieldSpecified;
            }
            set {
                this.networkClassAncillaryRoleFieldSpecified = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class GeographicCoordinateSystem : SpatialReference {
    }
}
