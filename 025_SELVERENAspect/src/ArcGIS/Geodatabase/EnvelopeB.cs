using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    /// <remarks />
    [GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [SerializableAttribute]
    [DebuggerStepThroughAttribute]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    public class EnvelopeB : Envelope
    {
        #region Fields

        private byte[] bytesField;

        #endregion Fields

        #region Constructors and Destructors

        public EnvelopeB()
        {
        }

        #endregion Constructors and Destructors

        #region Public Properties

        /// <remarks />
        [XmlElementAttribute(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, DataType = "base64Binary", Order = 0)]
        public byte[] Bytes
        {
            get
            {
                return bytesField;
            }
            set
            {
                bytesField = value;
            }
        }

        #endregion Public Properties
    }
}
