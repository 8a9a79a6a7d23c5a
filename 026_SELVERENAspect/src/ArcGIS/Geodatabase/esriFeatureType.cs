namespace SELVEREN.Aspect.ArcGIS.Geodatabase {
    using System.Xml.Serialization;

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.1")]
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.1")]
    public enum esriFeatureType {
        
        /// <remarks/>
        esriFTSimple,
        
        /// <remarks/>
        esriFTSimpleJunction,
        
        /// <remarks/>
        esriFTSimpleEdge,
        
        /// <remarks/>
        esriFTComplexJunction,
        
        /// <remarks/>
        esriFTComplexEdge,
        
        /// <remarks/>
        esriFTAnnotation,
        
        /// <remarks/>
        esriFTCoverageAnnotation,
        
        /// <remarks/>
        esriFTDimension,
    }
}
