using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [Serializable()]
    [DebuggerStepThrough()]
    [GeneratedCode("xsd", "4.0.30319.1")]
    [DesignerCategory("code")]
    [XmlInclude(typeof(GeometricNetworkMembership))]
    [XmlInclude(typeof(TopologyMembership))]
    public abstract class ControllerMembership
    {
    }
}
