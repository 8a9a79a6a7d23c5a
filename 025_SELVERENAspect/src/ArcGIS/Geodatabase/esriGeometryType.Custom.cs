namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    using System;
    using System.CodeDom.Compiler;
    using System.Xml.Serialization;

    /// <remarks/>
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [GeneratedCode("xsd", "4.0.30319.1")]
    [Serializable()]
    public enum esriGeometryType
    {
        /// <remarks/>
        esriGeometryPoint,
        
        /// <remarks/>
        esriGeometryMultipoint,
        
        /// <remarks/>
        esriGeometryPolyline,
        
        /// <remarks/>
        esriGeometryPolygon,
        
        /// <remarks/>
        esriGeometryMultiPatch
    }
}
