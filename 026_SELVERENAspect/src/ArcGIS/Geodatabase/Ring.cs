using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    [GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [Serializable()]
    public class Ring : Path
    {
    }
}
