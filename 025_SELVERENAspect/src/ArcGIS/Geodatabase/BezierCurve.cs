using System.ComponentModel;
using System.Xml.Serialization;
using System;
using System.Diagnostics;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    public class BezierCurve : Segment
    {

        private Point[] controlPointArrayField;

        private int degreeField;

        [System.Xml.Serialization.XmlArrayAttribute(Order = 1, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [System.Xml.Serialization.XmlArrayItemAttribute(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public Point[] ControlPointArray
        {
            get
            {
                return this.controlPointArrayField;
            }
            set
            {
                this.controlPointArrayField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute(Order = 0, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int Degree
        {
            get
            {
                return this.degreeField;
            }
            set
            {
                this.degreeField = value;
            }
        }
    }
}
