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
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [XmlInclude(typeof(BezierCurve))]
    [XmlInclude(typeof(Line))]
    [XmlInclude(typeof(CircularArc))]
    [XmlInclude(typeof(EllipticArc))]
    public abstract class Segment : Curve
    {
        private Point fromPointField;

        private Point toPointField;

        [XmlElementAttribute(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, Order = 0)]
        public Point FromPoint
        {
            get
            {
                return this.fromPointField;
            }
            set
            {
                this.fromPointField = value;
            }
        }

        [XmlElementAttribute(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, Order = 1)]
        public Point ToPoint
        {
            get
            {
                return this.toPointField;
            }
            set
            {
                this.toPointField = value;
            }
        }
    }
}
