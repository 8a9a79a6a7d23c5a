/*
 * Sends a serialized mobile service request to the server as one SOAP call and returns the raw
 * reply bytes. The stream overload copies the whole request into a byte array and hands it to the
 * byte-array overload. That overload's Invoke call sends the bytes as base64 in a document/literal
 * wrapped message under the schema namespace.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Carries a mobile service request to the server as a SOAP call, the request and the answer
    /// as base64 binary.
    /// </summary>
    [DesignerCategory("code")]
    [WebServiceBinding(Name = "MobileServerBinding", Namespace = SoapWebService.SchemaNamespace)]
    internal class SoapWebService : SoapHttpClientProtocol, ISynchronizationProtocol
    {
        internal const string SchemaNamespace = "http://www.esri.com/schemas/ArcGIS/9.3";

        internal SoapWebService(string url)
        {
            Url = url;
        }

        [SoapDocumentMethod("", RequestNamespace = SchemaNamespace, ResponseNamespace = SchemaNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("Result", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, DataType = "base64Binary")]
        public byte[] ExecuteRequest([XmlElement(Form = System.Xml.Schema.XmlSchemaForm.Unqualified, DataType = "base64Binary")] byte[] request)
        {
            // Invoke returns the method's return value as the first element of its result array,
            // so element 0 is the decoded Result bytes.
            return (byte[])Invoke("ExecuteRequest", new object[] { request })[0];
        }

        public byte[] ExecuteRequest(Stream requestStream)
        {
            using (MemoryStream buffer = new MemoryStream())
            {
                // Rewinds first so the whole request is sent no matter how much was written; a
                // stream that cannot seek throws here.
                requestStream.Seek(0, SeekOrigin.Begin);
                requestStream.CopyTo(buffer);
                return ExecuteRequest(buffer.ToArray());
            }
        }
    }
}
