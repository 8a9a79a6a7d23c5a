namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DEFeatureClass))]
    public class DETable : DEDataset {
        
        private bool hasOIDField;
        
        private string oIDFieldNameField;
        
        private Fields fieldsField;
        
        private Indexes indexesField;
        
        private string cLSIDField;
        
        private string eXTCLSIDField;
        
        private string[] relationshipClassNamesField;
        
        private string aliasNameField;
        
        private string modelNameField;
        
        private bool hasGlobalIDField;
        
        private bool hasGlobalIDFieldSpecified;
        
        private string globalIDFieldNameField;
        
        private string rasterFieldNameField;
        
        private PropertySet extensionPropertiesField;
        
        private string subtypeFieldNameField;
        
        private int defaultSubtypeCodeField;
        
        private bool defaultSubtypeCodeFieldSpecified;
        
        private Subtype[] subtypesField;
        
        private ControllerMembership[] controllerMembershipsField;

        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public bool HasOID {
            get {
                return this.hasOIDField;
            }
            set {
                this.hasOIDField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public string OIDFieldName {
            get {
                return this.oIDFieldNameField;
            }
            set {
                this.oIDFieldNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public Fields Fields {
            get {
                return this.fieldsField;
            }
            set {
                this.fieldsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public Indexes Indexes {
            get {
                return this.indexesField;
            }
            set {
                this.indexesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public string CLSID {
            get {
                return this.cLSIDField;
            }
            set {
                this.cLSIDField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=5)]
        public string EXTCLSID {
            get {
                return this.eXTCLSIDField;
            }
            set {
                this.eXTCLSIDField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=6)]
        [System.Xml.Serialization.XmlArrayItemAttribute("Name", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public string[] RelationshipClassNames {
            get {
                return this.relationshipClassNamesField;
            }
            set {
                this.relationshipClassNamesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=7)]
        public string AliasName {
            get {
                return this.aliasNameField;
            }
            set {
                this.aliasNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=8)]
        public string ModelName {
            get {
                return this.modelNameField;
            }
            set {
                this.modelNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=9)]
        public bool HasGlobalID {
            get {
                return this.hasGlobalIDField;
            }
            set {
                this.hasGlobalIDField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool HasGlobalIDSpecified {
            get {
                return this.hasGlobalIDFieldSpecified;
            }
            set {
                this.hasGlobalIDFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=10)]
        public string GlobalIDFieldName {
            get {
                return this.globalIDFieldNameField;
            }
            set {
                this.globalIDFieldNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=11)]
        public string RasterFieldName {
            get {
                return this.rasterFieldNameField;
            }
            set {
                this.rasterFieldNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=12)]
        public PropertySet ExtensionProperties {
            get {
                return this.extensionPropertiesField;
            }
            set {
                this.extensionPropertiesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=13)]
        public string SubtypeFieldName {
            get {
                return this.subtypeFieldNameField;
            }
            set {
                this.subtypeFieldNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=14)]
        public int DefaultSubtypeCode {
            get {
                return this.defaultSubtypeCodeField;
            }
            set {
                this.defaultSubtypeCodeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool DefaultSubtypeCodeSpecified {
            get {
                return this.defaultSubtypeCodeFieldSpecified;
            }
            set {
                this.defaultSubtypeCodeFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=15)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Subtype[] Subtypes {
            get {
                return this.subtypesField;
            }
            set {
                this.subtypesField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=16)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public ControllerMembership[] ControllerMemberships {
            get {
                return this.controllerMembershipsField;
            }
            set {
                this.controllerMembershipsField = value;
            }
        }
    }
}
