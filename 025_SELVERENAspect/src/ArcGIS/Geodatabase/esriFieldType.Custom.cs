namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    using System;
    using System.CodeDom.Compiler;
    using System.Xml.Serialization;

    /// <remarks/>
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [GeneratedCode("xsd", "4.0.30319.1")]
    [Serializable()]
    public enum esriFieldType
    {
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
        esriFieldTypeXML
    }
}
