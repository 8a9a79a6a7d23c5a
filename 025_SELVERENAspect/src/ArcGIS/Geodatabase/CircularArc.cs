using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
  [GeneratedCode("xsd", "4.0.30319.1")]
  [DesignerCategory("code")]
  [DebuggerStepThrough]
  [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
  [Serializable]
  public class CircularArc : Segment
  {
    private Point centerPointField;

    private double fromAngleField;

    private bool fromAngleFieldSpecified;

    private bool isCounterClockwiseField;

    private bool isLineField;

    private bool isMinorField;

    private double toAngleField;

    private bool toAngleFieldSpecified;

    [XmlElement(Order = 0, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public Point CenterPoint
    {
      get { return this.centerPointField; }
      set { this.centerPointField = value; }
    }

    [XmlElement(Order = 1, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public double FromAngle
    {
      get { return this.fromAngleField; }
      set { this.fromAngleField = value; }
    }

    [XmlIgnore]
    public bool FromAngleSpecified
    {
      get { return this.fromAngleFieldSpecified; }
      set { this.fromAngleFieldSpecified = value; }
    }

    [XmlElement(Order = 3, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public bool IsCounterClockwise
    {
      get { return this.isCounterClockwiseField; }
      set { this.isCounterClockwiseField = value; }
    }

    [XmlElement(Order = 5, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public bool IsLine
    {
      get { return this.isLineField; }
      set { this.isLineField = value; }
    }

    [XmlElement(Order = 4, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public bool IsMinor
    {
      get { return this.isMinorField; }
      set { this.isMinorField = value; }
    }

    [XmlElement(Order = 2, Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
    public double ToAngle
    {
      get { return this.toAngleField; }
      set { this.toAngleField = value; }
    }

    [XmlIgnore]
    public bool ToAngleSpecified
    {
      get { return this.toAngleFieldSpecified; }
      set { this.toAngleFieldSpecified = value; }
    }
  }
}
