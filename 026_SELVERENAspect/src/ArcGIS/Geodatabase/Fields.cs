namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    using System.Xml.Serialization;
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(Field[]))]
    public class Fields {
        
        private Field[] fieldArrayField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlArrayItemAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable=false)]
        [System.Xml.Serialization.XmlArrayAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified, Order=0)]
        public Field[] FieldArray {
            get {
                return this.fieldArrayField;
            }
            set {
                this.fieldArrayField = value;
            }
        }
    }
}
