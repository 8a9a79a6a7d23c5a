namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public enum esriFieldType {
        
        /// <remarks/>
        esriFieldTypeInteger,
        
        /// <remarks/>
        esriFieldTypeSmallInteger,
        
        /// <remarks/>
        esriFieldTypeDouble,
        
        /// <remarks/>
        esriFieldTypeSingle,
        
        /// <remarks/>
        esriFieldTypeString,
        
        /// <remarks/>
        esriFieldTypeDate,
        
        /// <remarks/>
        esriFieldTypeGeometry,
        
        /// <remarks/>
        esriFieldTypeOID,
        
        /// <remarks/>
        esriFieldTypeBlob,
        
        /// <remarks/>
        esriFieldTypeGlobalID,
        
        /// <remarks/>
        esriFieldTypeRaster,
        
        /// <remarks/>
        esriFieldTypeGUID,
        
        /// <remarks/>
        esriFieldTypeXML,
    }
}
