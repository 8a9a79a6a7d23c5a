using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    
    
    [GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [DebuggerStepThroughAttribute()]
    [DesignerCategoryAttribute("code")]
    [XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [Serializable()]
    public class GeometryDef {
        
        private int avgNumPointsField;
        
        private esriGeometryType geometryTypeField;
        
        private double gridSize0Field;
        
        private bool gridSize0FieldSpecified;
        
        private double gridSize1Field;
        
        private bool gridSize1FieldSpecified;
        
        private double gridSize2Field;
        
        private bool gridSize2FieldSpecified;
        
        private bool hasMField;
        
        private bool hasZField;
        
        private SpatialReference spatialReferenceField;
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public int AvgNumPoints {
            get {
                return this.avgNumPointsField;
            }
            set {
                this.avgNumPointsField = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=1)]
        public esriGeometryType GeometryType {
            get {
                return this.geometryTypeField;
            }
            set {
                this.geometryTypeField = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=5)]
        public double GridSize0 {
            get {
                return this.gridSize0Field;
            }
            set {
                this.gridSize0Field = value;
            }
        }
        
        [XmlIgnoreAttribute()]
        public bool GridSize0Specified {
            get {
                return this.gridSize0FieldSpecified;
            }
            set {
                this.gridSize0FieldSpecified = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=6)]
        public double GridSize1 {
            get {
                return this.gridSize1Field;
            }
            set {
                this.gridSize1Field = value;
            }
        }
        
        [XmlIgnoreAttribute()]
        public bool GridSize1Specified {
            get {
                return this.gridSize1FieldSpecified;
            }
            set {
                this.gridSize1FieldSpecified = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=7)]
        public double GridSize2 {
            get {
                return this.gridSize2Field;
            }
            set {
                this.gridSize2Field = value;
            }
        }
        
        [XmlIgnoreAttribute()]
        public bool GridSize2Specified {
            get {
                return this.gridSize2FieldSpecified;
            }
            set {
                this.gridSize2FieldSpecified = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=2)]
        public bool HasM {
            get {
                return this.hasMField;
            }
            set {
                this.hasMField = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=3)]
        public bool HasZ {
            get {
                return this.hasZField;
            }
            set {
                this.hasZField = value;
            }
        }
        
        [XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=4)]
        public SpatialReference SpatialReference {
            get {
                return this.spatialReferenceField;
            }
            set {
                this.spatialReferenceField = value;
            }
        }
    }
}
