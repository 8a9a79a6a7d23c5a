namespace SELVEREN.Aspect.ArcGIS.Geodatabase
{
    using System;
    using System.CodeDom.Compiler;
    using System.Xml.Serialization;

    /// <remarks/>
    [XmlType(Namespace = "http://www.esri.com/schemas/ArcGIS/10.1")]
    [GeneratedCode("xsd", "4.0.30319.1")]
    [Serializable()]
    public enum esriDatasetType
    {
        /// <remarks/>
        esriDTAny,
        
        /// <remarks/>
        esriDTContainer,
        
        /// <remarks/>
        esriDTGeo,
        
        /// <remarks/>
        esriDTFeatureDataset,
        
        /// <remarks/>
        esriDTFeatureClass,
        
        /// <remarks/>
        esriDTPlanarGraph,
        
        /// <remarks/>
        esriDTGeometricNetwork,
        
        /// <remarks/>
        esriDTText,
        
        /// <remarks/>
        esriDTTable,
        
        /// <remarks/>
        esriDTRelationshipClass,
        
        /// <remarks/>
        esriDTRasterDataset,
        
        /// <remarks/>
        esriDTRasterBand,
        
        /// <remarks/>
        esriDTTin,
        
        /// <remarks/>
        esriDTCadDrawing,
        
        /// <remarks/>
        esriDTRasterCatalog,
        
        /// <remarks/>
        esriDTTopology,
        
        /// <remarks/>
        esriDTToolbox,
        
        /// <remarks/>
        esriDTTool,
        
        /// <remarks/>
        esriDTNetworkDataset,
        
        /// <remarks/>
        esriDTTerrain,
        
        /// <remarks/>
        esriDTRepresentationClass,
        
        /// <remarks/>
        esriDTCadastralFabric,
        
        /// <remarks/>
        esriDTSchematicDataset,

        /// <remarks/>
        esriDTLocator,
    }
}
