using System.Xml.Serialization;
using System.ComponentModel;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    /// <remarks/>
    [System.SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    public class PolylineB : Polyline
    {
        private byte[] bytesField;

        /// <remarks/>
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, DataType="base64Binary", Order=0)]
        public byte[] Bytes
        {
            get
            {
                return this.bytesField;
            }
            set
            {
                this.bytesField = value;
            }
        }
    }
}
