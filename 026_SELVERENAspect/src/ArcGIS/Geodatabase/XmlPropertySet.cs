#pragma warning disable 1591

namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;

    /// <remarks/>
  [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
  [System.SerializableAttribute()]
  [System.Diagnostics.DebuggerStepThroughAttribute()]
  [System.ComponentModel.DesignerCategoryAttribute("code")]
  [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
  public partial class XmlPropertySet {
    
    private string xmlDocField;
    /// <remarks/>
    [System.Xml.Serialization.XmlElementAttribute(Order=0, Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public string XmlDoc {
      get {
        return this.xmlDocField;
      }
      set {
        this.xmlDocField = value;
      }
    }
  }
}
