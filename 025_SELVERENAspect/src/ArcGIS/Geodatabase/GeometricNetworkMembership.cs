using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    [GeneratedCode("xsd", "4.0.30319.1")]
    [Serializable]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    public partial class GeometricNetworkMembership : ControllerMembership
    {
        private string ancillaryRoleFieldNameField;

        private string enabledFieldNameField;

        private string geometricNetworkNameField;

        private esriNetworkClassAncillaryRole networkClassAncillaryRoleField;

        private bool networkClassAncillaryRoleFieldSpecified;

        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public string AncillaryRoleFieldName
        {
            get
            {
                return this.ancillaryRoleFieldNameField;
            }
            set
            {
                this.ancillaryRoleFieldNameField = value;
            }
        }

        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public string EnabledFieldName
        {
            get
            {
                return this.enabledFieldNameField;
            }
            set
            {
                this.enabledFieldNameField = value;
            }
        }

        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string GeometricNetworkName
        {
            get
            {
                return this.geometricNetworkNameField;
            }
            set
            {
                this.geometricNetworkNameField = value;
            }
        }

        [XmlElement(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public esriNetworkClassAncillaryRole NetworkClassAncillaryRole
        {
            get
            {
                return this.networkClassAncillaryRoleField;
            }
            set
            {
                this.networkClassAncillaryRoleField = value;
            }
        }

        [XmlIgnore]
        public bool NetworkClassAncillaryRoleSpecified
        {
            get
            {
                return this.networkClassAncillaryRoleFieldSpecified;
            }
            set
            {
                this.networkClassAncillaryRoleFieldSpecified = value;
            }
        }
    }
}
