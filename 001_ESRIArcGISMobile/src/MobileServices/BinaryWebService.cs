/*
 * Sends a binary request body to the service URL as an HTTP POST with no proxy, and returns the
 * response body as a byte array. The request stream is copied from position zero. The response is
 * rejected unless it has content, a status below 300 and an octet-stream content type. On failure
 * the connection's idle time is shortened and the exception is rethrown, and the response is
 * closed in every case.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Web.Services.Protocols;
namespace ESRI.ArcGIS.Mobile.MobileServices
{
    [DesignerCategory("code")]
    internal class BinaryWebService : HttpWebClientProtocol, ISynchronizationProtocol, IDisposable
    {
        private const string BinaryContentType = "application/octet-stream";
        private const int BufferSize = 4096;

        internal BinaryWebService(string url)
        {
            this.Url = url;
            // An empty proxy makes requests go straight to the URL.
            this.Proxy = GlobalProxySelection.GetEmptyWebProxy();
        }

        public byte[] ExecuteRequest(Stream stream)
        {
            HttpWebResponse response = null;
            HttpWebRequest request = null;
            try
            {
                request = this.GetWebRequest(new Uri(this.Url)) as HttpWebRequest;
                request.Method = "POST";
                request.ContentType = BinaryContentType;
                using (Stream requestStream = request.GetRequestStream())
                {
                    byte[] buffer = new byte[BufferSize];
                    int bytesRead = 0;
                    // The input stream is rewound, so callers may pass a stream they have just
                    // written to. It must be seekable.
                    stream.Seek(0, SeekOrigin.Begin);
                    while ((bytesRead = stream.Read(buffer, 0, buffer.Length)) != 0)
                    {
                        requestStream.Write(buffer, 0, bytesRead);
                        requestStream.Flush();
                    }
                }

                response = request.GetResponse() as HttpWebResponse;
                // A zero-length body counts as a protocol error. A length of -1 means the length
                // is unknown and is handled below.
                if (response == null || response.ContentLength == 0)
                    throw new WebException(null, null, WebExceptionStatus.ProtocolError, response);

                int statusCode = (int)response.StatusCode;
                if (statusCode >= 300)
                    throw new WebException(null, null, WebExceptionStatus.ProtocolError, response);

                // The content type is compared without regard to case, so a value such as
                // Application/Octet-Stream is accepted.
                if (string.Compare(response.ContentType, BinaryContentType, true) != 0)
                    throw new WebException(null, null, WebExceptionStatus.ProtocolError, response);

                using (Stream responseStream = response.GetResponseStream())
                {
                    // known length: read it at once
                    if (response.ContentLength > 0)
                    {
                        // When the server reports a length, exactly that many bytes are read in
                        // one call.
                        using (BinaryReader reader = new BinaryReader(responseStream))
                            return reader.ReadBytes(Convert.ToInt32(response.ContentLength));
                    }

                    // unknown length: read until the end of the stream
                    using (MemoryStream memoryStream = new MemoryStream(65536))
                    {
                        byte[] buffer = new byte[BufferSize];
                        int bytesRead;
                        while ((bytesRead = responseStream.Read(buffer, 0, buffer.Length)) > 0)
                            memoryStream.Write(buffer, 0, bytesRead);
                        return memoryStream.ToArray();
                    }
                }
            }
            catch (Exception)
            {
                // Setting the idle time to 5 ms lets the failed connection be discarded quickly
                // rather than reused.
                if (request != null)
                    request.ServicePoint.MaxIdleTime = 5;
                throw;
            }
            finally
            {
                if (response != null)
                    response.Close();
            }
        }
    }
}
