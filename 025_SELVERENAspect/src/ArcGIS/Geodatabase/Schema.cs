using System;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    ///<remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlInclude(typeof(PolylineB))]
    [System.Xml.Serialization.XmlInclude(typeof(Polyline))]
    [System.Xml.Serialization.XmlInclude(typeof(Polygon))]
    [System.Xml.Serialization.XmlInclude(typeof(TriangleStrip))]
    [System.Xml.Serialization.XmlInclude(typeof(TriangleFan))]
    [System.Xml.Serialization.XmlInclude(typeof(MultiPatch))]
    [System.Xml.Serialization.XmlInclude(typeof(MultiPatchN))]
    [System.Xml.Serialization.XmlInclude(typeof(MultiPatchB))]
    [System.Xml.Serialization.XmlInclude(typeof(Multipoint))]
    [System.Xml.Serialization.XmlInclude(typeof(MultipointN))]
    [System.Xml.Serialization.XmlInclude(typeof(MultipointB))]
    [System.Xml.Serialization.XmlInclude(typeof(Point))]
    [System.Xml.Serialization.XmlInclude(typeof(PointB))]
    [System.Xml.Serialization.XmlInclude(typeof(PointN))]
    [System.Xml.Serialization.XmlInclude(typeof(Curve))]
    [System.Xml.Serialization.XmlInclude(typeof(Path))]
    [System.Xml.Serialization.XmlInclude(typeof(Ring))]
    [System.Xml.Serialization.XmlInclude(typeof(PolylineN))]
    [System.Xml.Serialization.XmlInclude(typeof(Polycurve))]
    [System.Xml.Serialization.XmlInclude(typeof(PolygonB))]
    [System.Xml.Serialization.XmlInclude(typeof(PolygonN))]
    [System.Xml.Serialization.XmlInclude(typeof(Envelope))]
    [System.Xml.Serialization.XmlInclude(typeof(Segment))]
    [System.Xml.Serialization.XmlInclude(typeof(BezierCurve))]
    [System.Xml.Serialization.XmlInclude(typeof(CircularArc))]
    [System.Xml.Serialization.XmlInclude(typeof(EllipticArc))]
    [System.Xml.Serialization.XmlInclude(typeof(Line))]
    [System.Xml.Serialization.XmlInclude(typeof(EnvelopeB))]
    [System.Xml.Serialization.XmlInclude(typeof(EnvelopeN))]
    public class Geometry {}

    ///<remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlRootAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1", IsNullable=false)]
    public class Subtype
    {
        private string subtypeNameField;

        private int subtypeCodeField;

        private SubtypeFieldInfo[] fieldInfosField;

        ///<remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public string SubtypeName
        {
            get
            {
                return this.subtypeNameField;
            }
            set
            {
                this.subtypeNameField = value;
            }
        }

        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, Order = 1)]
        public int SubtypeCode
        {
            get
            {
                return this.subtypeCodeField;
            }
            set
            {
                this.subtypeCodeField = value;
            }
        }

        ///<remarks/>
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        public SubtypeFieldInfo[] FieldInfos
        {
            get
            {
                return this.fieldInfosField;
            }
            set
            {
                this.fieldInfosField = value;
            }
        }
    }
}
