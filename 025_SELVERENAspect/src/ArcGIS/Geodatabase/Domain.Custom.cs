namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    using System;
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Xml.Serialization;

    /// <remarks/>
    [XmlType(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [GeneratedCode("xsd", "4.0.30319.1")]
    [Serializable()]
    [DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [XmlInclude(typeof(CodedValueDomain))]
    [XmlInclude(typeof(RangeDomain))]
    [XmlRoot(Namespace="http://www.esri.com/schemas/ArcGIS/10.1", IsNullable=false)]
    public abstract class Domain
    {
        
        private string descriptionField;
        
        private string domainNameField;
        
        private esriFieldType fieldTypeField;
        
        private esriMergePolicyType mergePolicyField;
        
        private string ownerField;
        
        private esriSplitPolicyType splitPolicyField;
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string DomainName {
            get {
                return this.domainNameField;
            }
            set {
                this.domainNameField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public esriFieldType FieldType {
            get {
                return this.fieldTypeField;
            }
            set {
                this.fieldTypeField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public esriMergePolicyType MergePolicy {
            get {
                return this.mergePolicyField;
            }
            set {
                this.mergePolicyField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=5)]
        public string Owner {
            get {
                return this.ownerField;
            }
            set {
                this.ownerField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public esriSplitPolicyType SplitPolicy {
            get {
                return this.splitPolicyField;
            }
            set {
                this.splitPolicyField = value;
            }
        }
    }

    /// <remarks/>
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [GeneratedCode("xsd", "4.0.30319.1")]
    [Serializable()]
    [DebuggerStepThrough()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public class RangeDomain : Domain
    {
        
        private object maxValueField;
        
        private object minValueField;
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public object MaxValue {
            get {
                return this.maxValueField;
            }
            set {
                this.maxValueField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public object MinValue {
            get {
                return this.minValueField;
            }
            set {
                this.minValueField = value;
            }
        }
    }
}
