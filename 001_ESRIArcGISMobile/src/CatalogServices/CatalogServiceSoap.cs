/*
 * Wraps two parameterless operations of a server's catalog SOAP endpoint, sent to the URL given at
 * construction. Each call goes through the base class's Invoke with an empty argument array and
 * casts element 0 of the returned array, which the return attribute maps from an unqualified
 * Result element.
 */
using System;
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;

namespace ESRI.ArcGIS.Mobile.CatalogServices
{
    /// <summary>
    /// SOAP client of a server's catalog service: asks whether the server requires tokens and
    /// where its token service is.
    /// </summary>
    [DesignerCategory("code")]
    [WebServiceBinding(Name = "CatalogBinding", Namespace = CatalogService.SchemaNamespace)]
    public class CatalogService : SoapHttpClientProtocol
    {
        internal const string SchemaNamespace = "http://www.esri.com/schemas/ArcGIS/10.0";

        public CatalogService(string url)
        {
            Url = url;
        }

        /// <summary>
        /// Document/literal wrapped: the request element is named after the method, and both
        /// request and response elements use the schema namespace above.
        /// </summary>
        [SoapDocumentMethod("", RequestNamespace = SchemaNamespace, ResponseNamespace = SchemaNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElement("Result", Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public bool RequiresTokens()
        {
            // The cast assumes the deserialized Result is a boolean.
            return (bool)Invoke("RequiresTokens", new object[0])[0];
        }

        [SoapDocumentMethod("", RequestNamespace = SchemaNamespace, ResponseNamespace = SchemaNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElement("Result", Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string GetTokenServiceURL()
        {
            return (string)Invoke("GetTokenServiceURL", new object[0])[0];
        }
    }
}
