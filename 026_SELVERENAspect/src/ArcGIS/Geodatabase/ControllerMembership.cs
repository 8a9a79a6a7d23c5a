#pragma warning disable 1591

namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;

    /// <remarks/>
  [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
  [System.SerializableAttribute()]
  [System.Diagnostics.DebuggerStepThroughAttribute()]
  [System.ComponentModel.DesignerCategoryAttribute("code")]
  [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
  [System.Xml.Serialization.XmlIncludeAttribute(typeof(GeometricNetworkMembership))]
  [System.Xml.Serialization.XmlIncludeAttribute(typeof(TopologyMembership))]
  public abstract partial class ControllerMembership {
  }
}
