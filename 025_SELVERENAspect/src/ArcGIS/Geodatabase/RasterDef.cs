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
    public class RasterDef {
        
        private string descriptionField;
        
        private bool isByFunctionField;
        
        private bool isByFunctionFieldSpecified;
        
        private bool isByRefField;
        
        private bool isByRefFieldSpecified;
        
        private SpatialReference spatialReferenceField;
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string Description {
            get {
                return this.descriptionField;
            }
            set {
                this.descriptionField = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public bool IsByFunction {
            get {
                return this.isByFunctionField;
            }
            set {
                this.isByFunctionField = value;
            }
        }
        
        /// <remarks/>
        [XmlIgnore()]
        public bool IsByFunctionSpecified {
            get {
                return this.isByFunctionFieldSpecified;
            }
            set {
                this.isByFunctionFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public bool IsByRef {
            get {
                return this.isByRefField;
            }
            set {
                this.isByRefField = value;
            }
        }
        
        /// <remarks/>
        [XmlIgnore()]
        public bool IsByRefSpecified {
            get {
                return this.isByRefFieldSpecified;
            }
            set {
                this.isByRefFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public SpatialReference SpatialReference {
            get {
                return this.spatialReferenceField;
            }
            set {
                this.spatialReferenceField = value;
            }
        }
    }
}
