using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
  [GeneratedCode("xsd", "4.0.30319.1")]
  [Serializable]
  [DesignerCategory("code")]
  [DebuggerStepThrough]
  [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
  public class TriangleStrip : Geometry
  {
    private Point[] pointArrayField;

    [XmlArray(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, Order = 0)]
    [XmlArrayItem(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
    public Point[] PointArray
    {
      get { return pointArrayField; }
      set { pointArrayField = value; }
    }
  }

  [GeneratedCode("xsd", "4.0.30319.1")]
  [DebuggerStepThrough]
  [DesignerCategory("code")]
  [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
  [Serializable]
  [XmlInclude(typeof(Field[]))]
  public class Fields
  {
    private Field[] fieldArrayField;

    [XmlArray(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, Order = 0)]
    [XmlArrayItem(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
    public Field[] FieldArray
    {
      get { return this.fieldArrayField; }
      set { this.fieldArrayField = value; }
    }
  }
}
