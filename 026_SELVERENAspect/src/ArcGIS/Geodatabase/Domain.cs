namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CodedValueDomain))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(RangeDomain))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1", IsNullable=false)]
    public abstract class Domain {
        
        private string descriptionField;
        
        private string domainNameField;
        
        private esriFieldType fieldTypeField;
        
        private esriMergePolicyType mergePolicyField;
        
        private string ownerField;
        
        private esriSplitPolicyType splitPolicyField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=4, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string DomainName {
            get {
                return this.domainNameField;
            }
            set {
                this.domainNameField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=1, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public esriFieldType FieldType {
            get {
                return this.fieldTypeField;
            }
            set {
                this.fieldTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=2, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public esriMergePolicyType MergePolicy {
            get {
                return this.mergePolicyField;
            }
            set {
                this.mergePolicyField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=5, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string Owner {
            get {
                return this.ownerField;
            }
            set {
                this.ownerField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Order=3, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public esriSplitPolicyType SplitPolicy {
            get {
                return this.splitPolicyField;
            }
            set {
                this.splitPolicyField = value;
            }
        }
    }
}
