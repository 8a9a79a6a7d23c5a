using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    [GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class TopologyMembership : ControllerMembership
    {
        private string topologyNameField;

        private double weightField;

        private int xYRankField;

        private int zRankField;

        private bool eventNotificationOnValidateField;

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public bool EventNotificationOnValidate
        {
            get
            {
                return this.eventNotificationOnValidateField;
            }
            set
            {
                this.eventNotificationOnValidateField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string TopologyName
        {
            get
            {
                return this.topologyNameField;
            }
            set
            {
                this.topologyNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public double Weight
        {
            get
            {
                return this.weightField;
            }
            set
            {
                this.weightField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public int XYRank
        {
            get
            {
                return this.xYRankField;
            }
            set
            {
                this.xYRankField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public int ZRank
        {
            get
            {
                return this.zRankField;
            }
            set
            {
                this.zRankField = value;
            }
        }
    }

    [GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public class PropertySet
    {
        private PropertySetProperty[] propertyArrayField;

        [XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        [XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public PropertySetProperty[] PropertyArray
        {
            get
            {
                return this.propertyArrayField;
            }
            set
            {
                this.propertyArrayField = value;
            }
        }
    }

    [GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [SerializableAttribute()]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [XmlIncludeAttribute(typeof(DEFeatureClass))]
    public class DETable : DEDataset
    {
        private bool hasOIDField;

        private string oIDFieldNameField;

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

        private Fields fieldsField;

        private Indexes indexesField;

        private ControllerMembership[] controllerMembershipsField;

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public bool HasOID
        {
            get
            {
                return this.hasOIDField;
            }
            set
            {
                this.hasOIDField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public string OIDFieldName
        {
            get
            {
                return this.oIDFieldNameField;
            }
            set
            {
                this.oIDFieldNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public Fields Fields
        {
            get
            {
                return this.fieldsField;
            }
            set
            {
                this.fieldsField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public Indexes Indexes
        {
            get
            {
                return this.indexesField;
            }
            set
            {
                this.indexesField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public string CLSID
        {
            get
            {
                return this.cLSIDField;
            }
            set
            {
                this.cLSIDField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=5)]
        public string EXTCLSID
        {
            get
            {
                return this.eXTCLSIDField;
            }
            set
            {
                this.eXTCLSIDField = value;
            }
        }

        [XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=6)]
        [XmlArrayItemAttribute("Name", Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public string[] RelationshipClassNames
        {
            get
            {
                return this.relationshipClassNamesField;
            }
            set
            {
                this.relationshipClassNamesField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=7)]
        public string AliasName
        {
            get
            {
                return this.aliasNameField;
            }
            set
            {
                this.aliasNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=8)]
        public string ModelName
        {
            get
            {
                return this.modelNameField;
            }
            set
            {
                this.modelNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=9)]
        public bool HasGlobalID
        {
            get
            {
                return this.hasGlobalIDField;
            }
            set
            {
                this.hasGlobalIDField = value;
            }
        }

        [XmlIgnoreAttribute()]
        public bool HasGlobalIDSpecified
        {
            get
            {
                return this.hasGlobalIDFieldSpecified;
            }
            set
            {
                this.hasGlobalIDFieldSpecified = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=10)]
        public string GlobalIDFieldName
        {
            get
            {
                return this.globalIDFieldNameField;
            }
            set
            {
                this.globalIDFieldNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=11)]
        public string RasterFieldName
        {
            get
            {
                return this.rasterFieldNameField;
            }
            set
            {
                this.rasterFieldNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=12)]
        public PropertySet ExtensionProperties
        {
            get
            {
                return this.extensionPropertiesField;
            }
            set
            {
                this.extensionPropertiesField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=13)]
        public string SubtypeFieldName
        {
            get
            {
                return this.subtypeFieldNameField;
            }
            set
            {
                this.subtypeFieldNameField = value;
            }
        }

        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=14)]
        public int DefaultSubtypeCode
        {
            get
            {
                return this.defaultSubtypeCodeField;
            }
            set
            {
                this.defaultSubtypeCodeField = value;
            }
        }

        [XmlIgnoreAttribute()]
        public bool DefaultSubtypeCodeSpecified
        {
            get
            {
                return this.defaultSubtypeCodeFieldSpecified;
            }
            set
            {
                this.defaultSubtypeCodeFieldSpecified = value;
            }
        }

        [XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=15)]
        [XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public Subtype[] Subtypes
        {
            get
            {
                return this.subtypesField;
            }
            set
            {
                this.subtypesField = value;
            }
        }

        [XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=16)]
        [XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public ControllerMembership[] ControllerMemberships
        {
            get
            {
                return this.controllerMembershipsField;
            }
            set
            {
                this.controllerMembershipsField = value;
            }
        }
    }
}
