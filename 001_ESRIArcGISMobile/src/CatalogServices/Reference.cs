using System;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;


namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /* ArcGIS Mobile enum */
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.0")]
    public enum ServiceCatalogMessageFormat {
        
        /// <remarks/>
        esriServiceCatalogMessageFormatSoap,
        
        /// <remarks/>
        esriServiceCatalogMessageFormatBin,
        
        /// <remarks/>
        esriServiceCatalogMessageFormatSoapOrBin,
    }

    /* ArcGIS Mobile enum */
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://www.esri.com/schemas/ArcGIS/10.0")]
    public enum ArcGISVersion {
        
        /// <remarks/>
        esriArcGISVersion83,
        
        /// <remarks/>
        esriArcGISVersion90,
        
        /// <remarks/>
        esriArcGISVersion92,
        
        /// <remarks/>
        esriArcGISVersion93,
        
        /// <remarks/>
        esriArcGISVersion10,
    }
}
